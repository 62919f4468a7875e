Imports RenleTro.CALVENEX
Imports RenleTro.Utility
Imports RenleTro.Threading
Imports Rfid.Records
Imports System.IO
Imports System.Threading
Namespace RenleTro.CabineTRACK.CALVENEX
   ''' <summary>
   ''' An instance of this class is used to control all communications with the Host.
   ''' </summary>
   ''' <remarks></remarks>
   Public Class HostControl
      Inherits ThreadManager
      ''' <summary>
      ''' This is the maximum amount of time that the ThreadMain procedure will wait
      ''' before taking some action, regardless of what it was doing.
      ''' </summary>
      ''' <remarks></remarks>
      Const MaxWaitTime As Integer = 10000

      ''' <summary>
      ''' Handlers of these events run on the HostControl worker thread. Windows Forms handlers must
      ''' marshal to the UI thread before they touch controls.
      ''' </summary>
      Public Delegate Sub ConnectionStatusChangedDelegate(ByVal sender As HostControl, ByVal IsConnected As Boolean)
      Public Delegate Sub TagObservationSentDelegate(ByVal sender As HostControl, ByVal TagObsCount As Integer)
      Public Delegate Sub TagObservationStoredDelegate(ByVal sender As HostControl, ByVal TagObsCount As Integer)

      ''' <summary>
      ''' This event is raised whenever the status of the connection to the Host changes
      ''' </summary>
      ''' <param name="sender">The HostControl instance that raised the event</param>
      ''' <param name="IsConnected">True if the connection to the Host is up, False otherwise.</param>
      ''' <remarks></remarks>
      Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
      ''' <summary>
      ''' This event is raised whenever a TagObservation instance is sent successfully to the Host.
      ''' </summary>
      ''' <param name="sender">The HostControl instance that raised the event</param>
      ''' <param name="TagObsCount">The number of TagObservation instances yet to be successfully sent to the Host.</param>
      ''' <remarks></remarks>
      Public Event TagObservationSent As TagObservationSentDelegate
      ''' <summary>
      ''' This event is raised whenever a TagObservation instance is added to the queue to be
      ''' sent to the Host.
      ''' </summary>
      ''' <param name="sender">The HostControl instance that raised the event</param>
      ''' <param name="TagObsCount">The number of TagObservation instances yet to be successfully sent to the Host</param>
      ''' <remarks></remarks>
      Public Event TagObservationStored As TagObservationStoredDelegate


      ''' <summary>
      ''' Instantiate an instance of this class
      ''' </summary>
      ''' <param name="Host">The name or IP address of the Host to connect to</param>
      ''' <param name="Port">The Port on the Host to connect to</param>
      ''' <remarks></remarks>
      Public Sub New(ByVal Host As String, ByVal Port As Integer)
         Me.New(Host, Port, Nothing)
      End Sub
      ''' <summary>
      ''' Instantiate an instance of this class
      ''' </summary>
      ''' <param name="Host">The name or IP address of the Host to connect to</param>
      ''' <param name="Port">The Port on the Host to connect to</param>
      ''' <param name="HostDbConnectionString">The connection string that specifies how to connect
      ''' to the Host Database</param>
      ''' <remarks></remarks>
      Public Sub New(ByVal Host As String, ByVal Port As Integer, ByVal HostDbConnectionString As String)
         MyBase.New()

         _ConnCtl = New ConnectionManager(Host, Port)
         ' The cache directory must exist before the store and the database cache are created on
         ' it. CreateDirectory also creates any missing parent folders.
         _CacheDir = Path.Combine(GetCommonAppDataPath(), "Cache")
         If (Not Directory.Exists(_CacheDir)) Then
            Dim Retval As DirectoryInfo = Directory.CreateDirectory(_CacheDir)
         End If
         _FileManager = New TagObservationStore(_CacheDir)

         ' Without a connection string, every lookup returns False and leaves its ByRef arguments
         ' untouched, and table syncing is skipped.
         If (HostDbConnectionString IsNot Nothing) Then
            _UserLookup = New DatabaseAccess(HostDbConnectionString, _CacheDir)
         Else
            _UserLookup = Nothing
         End If
      End Sub

      Public Shared Function GetCommonAppDataPath() As String
         ' The path is built on the first call and the same string is returned afterwards.
         Static DataPath As String = Nothing
         ' returns C:\Users\All Users\AppData\Roaming ( or C:\ProgramData ) 
         If (DataPath Is Nothing) Then
            DataPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            DataPath = Path.Combine(DataPath, Path.Combine("RenleTro", "CabineTRACK"))
            DataPath = Path.Combine(DataPath, "CALVENEX")
         End If
         Return DataPath
      End Function

      Public ReadOnly Property IsConnected As Boolean
         Get
            If (_ConnCtl Is Nothing) OrElse (Not _ConnCtl.IsConnected) Then
               Return False
            Else
               Return True
            End If
         End Get
      End Property
      Public ReadOnly Property TagObservationCount As Integer
         Get
            Return _FileManager.Count
         End Get
      End Property
      ''' <summary>
      ''' This is meaningful only once ThreadMain has run. Before that, the startup timestamp holds
      ''' Date's default value.
      ''' </summary>
      Public ReadOnly Property UpTime As TimeSpan
         Get
            Return System.DateTime.Now - _ThreadStartupTimestamp
         End Get
      End Property
      ''' <summary>
      ''' Used to identify this ThreadManager instance.
      ''' </summary>
      ''' <value></value>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Public Overrides ReadOnly Property Name As String
         Get
            Return "CALVENEX"
         End Get
      End Property

      Public Function LookupUser(ByVal BadgeNumber As String, ByRef User As CALVENEXUser, ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As Date) As Boolean
         If (_UserLookup IsNot Nothing) Then Return _UserLookup.TryGetCalvenexUser(BadgeNumber, User, RetrievedFromHost, LocalCopyTimestamp)
         Return False
      End Function
      Public Function LookupPalletIDSuffix(ByVal ReadLocation As String, ByRef PalletIDSuffix As String, ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As Date) As Boolean
         If (_UserLookup IsNot Nothing) Then Return _UserLookup.TryGetLocationName(ReadLocation, PalletIDSuffix, RetrievedFromHost, LocalCopyTimestamp)
         Return False
      End Function

      Public Function LookupItemBase(ByVal ItemBase As String, _
                                     ByRef RFIDItemBase As RFIDItemBaseRecord, _
                                     ByRef RetrievedFromHost As Boolean, _
                                     ByRef LocalCopyTimestamp As Date) As Boolean
         If (_UserLookup IsNot Nothing) Then Return _UserLookup.TryGetItemBase(ItemBase, RFIDItemBase, RetrievedFromHost, LocalCopyTimestamp)
         Return False
      End Function

      Public Function GetRFIDItemBases(ByRef ItemBaseList As List(Of RFIDItemBaseRecord), _
                                       ByRef RetrievedFromHost As Boolean, _
                                       ByRef LocalCopyTimestamp As Date) As Boolean
         If (_UserLookup IsNot Nothing) Then Return _UserLookup.LoadRfidItems(ItemBaseList, RetrievedFromHost, LocalCopyTimestamp)
         Return False
      End Function

      Public Function LookupRFIDItemBasePlusProcCode(ByVal ItemBase As String, _
                                                     ByRef RFIDItemBase As RFIDItemBaseRecord, _
                                                     ByRef ProcessCode As Byte, _
                                                     ByRef RetrievedFromHost As Boolean, _
                                                     ByRef LocalCopyTimestamp As Date) As Boolean
         If (_UserLookup IsNot Nothing) Then Return _UserLookup.TryGetItemBaseByCode(ItemBase, RFIDItemBase, ProcessCode, RetrievedFromHost, LocalCopyTimestamp)
         Return False
      End Function

      Public Function LookupProcessCodeFromItemBase(ByVal ItemBase As String, _
                                                    ByRef ProcessCode As Byte, _
                                                    ByRef RetrievedFromHost As Boolean, _
                                                    ByRef LocalCopyTimestamp As Date) As Boolean
         If (_UserLookup IsNot Nothing) Then Return _UserLookup.TryGetProcessCode(ItemBase, ProcessCode, RetrievedFromHost, LocalCopyTimestamp)
         Return False
      End Function

      Public Function LookupPaintedItemRecord(ByVal ComponentItemBase As String, ByVal ParentItemBase As String, _
                                              ByRef PaintedItemRec As PaintedItemRecord, ByRef RetrievedFromHost As Boolean, _
                                              ByRef LocalCopyTimestamp As Date) As Boolean
         If (_UserLookup IsNot Nothing) Then Return _UserLookup.TryFindPaintedItemByKeys(ComponentItemBase, ParentItemBase, PaintedItemRec, RetrievedFromHost, LocalCopyTimestamp)
         Return False
      End Function
      Public Function LookupComponentItemBase(ByVal ComponentItemBase As String, ByRef PaintedItemRec As PaintedItemRecord, _
                                              ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As Date) As Boolean
         If (_UserLookup IsNot Nothing) Then Return _UserLookup.TryGetPaintedItem(ComponentItemBase, PaintedItemRec, RetrievedFromHost, LocalCopyTimestamp)
         Return False
      End Function
      Public Function GetAllPaintedItems(ByRef PaintedItemList As List(Of PaintedItemRecord), _
                                         ByRef RetrievedFromHost As Boolean, _
                                         ByRef LocalCopyTimestamp As Date) As Boolean
         ' Nothing is passed as the colour here, while GetByParentItemColor passes a colour to the
         ' same call.
         If (_UserLookup IsNot Nothing) Then Return _UserLookup.LoadPaintedItems(Nothing, PaintedItemList, RetrievedFromHost, LocalCopyTimestamp)
         Return False
      End Function
      Public Function GetByParentItemColor(ByVal ParentItemColor As String, _
                                           ByRef PaintedItemList As List(Of PaintedItemRecord), _
                                           ByRef RetrievedFromHost As Boolean, _
                                           ByRef LocalCopyTimestamp As Date) As Boolean
         If (_UserLookup IsNot Nothing) Then Return _UserLookup.LoadPaintedItems(ParentItemColor, PaintedItemList, RetrievedFromHost, LocalCopyTimestamp)
         Return False
      End Function
      Public Function GetPaintedItemByComponentItemAndParentItemColor(ByVal ComponentItemBase As String, ByVal ParentItemColor As String, _
                                                                      ByRef PaintedItem As PaintedItemRecord, _
                                                                      ByRef RetrievedFromHost As Boolean, _
                                                                      ByRef LocalCopyTimestamp As Date) As Boolean
         If (_UserLookup IsNot Nothing) Then Return _UserLookup.TryFindPaintedItemByCode(ComponentItemBase, ParentItemColor, PaintedItem, RetrievedFromHost, LocalCopyTimestamp)
         Return False
      End Function
      Public Function GetUniqueParentItemColors(ByRef ParentItemColorList As List(Of String), _
                                                ByRef RetrievedFromHost As Boolean, _
                                                ByRef LocalCopyTimestamp As Date) As Boolean
         If (_UserLookup IsNot Nothing) Then Return _UserLookup.LoadItemIdentifiers(ParentItemColorList, RetrievedFromHost, LocalCopyTimestamp)
         Return False
      End Function

      Public Function GetColorsFromMasterTable(ByRef MasterColorList As List(Of MasterItemRecord), _
                                               ByRef RetrievedFromHost As Boolean, _
                                               ByRef LocalCopyTimestamp As Date) As Boolean
         If (_UserLookup IsNot Nothing) Then Return _UserLookup.LoadMasterItems(MasterColorList, RetrievedFromHost, LocalCopyTimestamp)
         Return False
      End Function
      Public Function GetGlazeColorsFromMasterTable(ByRef MasterGlazeColorList As List(Of MasterItemRecord), _
                                                    ByRef RetrievedFromHost As Boolean, _
                                                    ByRef LocalCopyTimestamp As Date) As Boolean
         If (_UserLookup IsNot Nothing) Then Return _UserLookup.LoadMasterRecords(MasterGlazeColorList, RetrievedFromHost, LocalCopyTimestamp)
         Return False
      End Function
      Public Function GetSPCCHRColorsFromMasterTable(ByRef MasterSPCCHRColorList As List(Of MasterItemRecord), _
                                                     ByRef RetrievedFromHost As Boolean, _
                                                     ByRef LocalCopyTimestamp As Date) As Boolean
         If (_UserLookup IsNot Nothing) Then Return _UserLookup.TryLoadMasterItems(MasterSPCCHRColorList, RetrievedFromHost, LocalCopyTimestamp)
         Return False
      End Function
      Public Function GetANTCFGFromMasterTable(ByRef MasterANTCFGList As List(Of MasterItemRecord), _
                                               ByRef RetrievedFromHost As Boolean, _
                                               ByRef LocalCopyTimestamp As Date) As Boolean
         If (_UserLookup IsNot Nothing) Then Return _UserLookup.TryLoadMasterItemsAny(MasterANTCFGList, RetrievedFromHost, LocalCopyTimestamp)
         Return False
      End Function

      Public Sub SetStationStatus(ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean)
         ' Locking the event object shared with ThreadMain keeps the three flags consistent with
         ' the status report being sent.
         SyncLock _StationStatusAvailable
            _StationIsEnabled = IsEnabled
            _StationIsRunning = IsRunning
            _ReaderIsOnLine = ReaderOnLine
            _StationStatusAvailable.Set()
         End SyncLock
      End Sub

      Public Function LogTagObservation(ByVal TagObs As TagObservation) As Boolean
         ' Unless we add a limit on the number of TagObservation instances stored 
         ' (similar to what is done in ItemTracer.RTLSInstance) by the HC 
         ' then we wil never return False
         If Not _TagObsQueue.IsStopped Then
            ' This returns False only when the queue has been stopped.
            _TagObsQueue.Enqueue(New TagObservation(TagObs))
            Return True
         Else
            Logger.LogMessage(Logger.LogLevel.Info, _
                              String.Format("CALVENEX: HostControl.LogMessage: Object Identifier = '{0}'", _
                                            _TagObsQueue.Count.ToString()))
            Return False
         End If
      End Function

      Public Function PostTagActivity(ByVal TagAct As TagActivity) As Boolean
         ' This returns False only when the activity queue has been stopped.
         If (Not _TagActQueue.IsStopped) Then
            _TagActQueue.Enqueue(New TagActivity(TagAct))
            Return True
         Else
            Return False
         End If
      End Function

      ' Thread Global data
      Dim _ConnCtl As ConnectionManager
      Dim _CacheDir As String
      Dim _FileManager As TagObservationStore
      Dim _UserLookup As DatabaseAccess
      Dim _ThreadStartupTimestamp As Date
      Dim _LastHeartBeatTimestamp As Date
      ''' <summary>
      ''' This is the number of milliseconds between connect attempts while offline.
      ''' </summary>
      Dim _ConnectRetryInterval As Integer = MaxWaitTime
      Dim _StationStatusAvailable As New ManualResetEvent(False)
      Dim _StationIsEnabled As Boolean = False
      Dim _StationIsRunning As Boolean = False
      Dim _ReaderIsOnLine As Boolean = False
      Dim _TagObsQueue As New BlockingQueue(Of TagObservation)(2000)
      Dim _TagActQueue As New BlockingQueue(Of TagActivity)(2000)
      ''' <summary>
      ''' This is the thread main routine. It is called by the base class method ThreadProc.
      ''' Before this method is invoked, the thread state is set to "Running".
      ''' When this method returns, the base class method ThreadProc sets the thread state
      ''' to "Stopped" and then exits.
      ''' </summary>
      ''' <remarks>
      ''' The base class method Halt can by called, either by the thread itself or another thread 
      ''' to initiate an orderly shutdown of this thread.
      ''' </remarks>
      Protected Overrides Sub ThreadMain()
         ' UpTime, which is sent in every status report, is measured from this point.
         _ThreadStartupTimestamp = System.DateTime.Now

         _LastHeartBeatTimestamp = DateTime.Now.Subtract(New TimeSpan(0, 0, 30))

         _FileManager.Open()

         ' Wait handles: 0 = station status, 1 = tag observation queue,
         ' 2 = tag activity queue, 3 = stop request
         Dim Events As WaitHandle() = New WaitHandle() {_StationStatusAvailable, _
                                                        _TagObsQueue.NotEmptyEvent, _
                                                        _TagActQueue.NotEmptyEvent, _
                                                        Me.StopEvent}
         Dim EventId As Integer = 0
         Dim Stopping As Boolean = False
         Dim IsConnected As Boolean = False
         ' The watch is running from the start, so the first connect attempt happens only after
         ' _ConnectRetryInterval has elapsed.
         Dim SocketWatch As Stopwatch = Stopwatch.StartNew
         Dim RetryConnect As Boolean = False
         Dim NextUpdateCheckTimestamp As Date = DateTime.Now

         Do
            Try
               ' Step 1: see if we are connected
               ' When a TCP connection is dropped, this could block your thread for a significant
               ' amount of time. We do not want to do this during a command/response though.
               Dim CurrentlyConnected As Boolean = _ConnCtl.IsConnected
               If (Not CurrentlyConnected) Then
                  ' If not connected, then it is not that important at times whether or not the 
                  ' connect process blocks
                  If (SocketWatch.ElapsedMilliseconds > _ConnectRetryInterval) Then
                     ' Reset also stops the watch. After a successful connect it stays stopped at
                     ' zero until a dropped connection restarts it.
                     SocketWatch.Reset()
                     RetryConnect = True
                  End If
                  If RetryConnect Then
                     _ConnCtl.Connect()
                     CurrentlyConnected = _ConnCtl.IsConnected
                     If (Not CurrentlyConnected) Then
                        SocketWatch.Reset()
                        SocketWatch.Start()
                     End If
                     RetryConnect = False
                  End If
               End If
               ' ConnectionStatusChanged is raised only when the state differs from the previous
               ' pass, not on every pass.
               If (CurrentlyConnected <> IsConnected) Then
                  If (CurrentlyConnected) Then
                     ' Setting the status event on a new connection makes the current status go to
                     ' the Host on this same pass, after an outage.
                     _StationStatusAvailable.Set()
                  Else
                     ' A dropped connection starts the retry timer at zero, so the first reconnect
                     ' attempt comes one full interval later.
                     SocketWatch.Reset()
                     SocketWatch.Start()
                  End If
                  RaiseEvent ConnectionStatusChanged(Me, CurrentlyConnected)
                  IsConnected = CurrentlyConnected
               End If

               ' Report a changed station status to the Host while the connection is up
               If _StationStatusAvailable.WaitOne(0, False) Then
                  If _ConnCtl.IsConnected Then
                     ' This takes the same lock as SetStationStatus, so the three flags are read
                     ' as one set. The event is reset before the lock is released, so a status
                     ' change made during the send sets it again and is not lost.
                     SyncLock _StationStatusAvailable
                        Dim DataReceived As Boolean = _ConnCtl.SendStatusReport(UpTime, _
                                                                                _StationIsEnabled, _
                                                                                _StationIsRunning, _
                                                                                _ReaderIsOnLine)
                        _StationStatusAvailable.Reset()
                     End SyncLock
                  Else
                     ' A pending status is dropped while offline. Nothing is lost, because the
                     ' reconnect path above sets the event again.
                     _StationStatusAvailable.Reset()
                  End If
               End If

               ' if the host connection is up and tag observations are stored,
               ' send the first stored one to the host
               If _ConnCtl.IsConnected And Not _FileManager.IsEmpty Then
                  Dim TagObsId As Integer = 0
                  Dim TagObs As TagObservation = Nothing
                  If _FileManager.TryGetNext(TagObsId, TagObs) Then
                     If _ConnCtl.SubmitObservation(TagObs) Then
                        ' A stored item is removed only after the Host accepts it. On failure it
                        ' stays in the store and is tried again on the next pass.
                        _FileManager.Remove(TagObsId)
                        RaiseEvent TagObservationSent(Me, _FileManager.Count)
                     End If
                  End If
               End If

               ' if the host connection is up and nothing is stored, send directly
               ' from the queues; otherwise store the queued items
               If _ConnCtl.IsConnected And _FileManager.IsEmpty Then
                  If (Not _TagObsQueue.IsEmpty) Then
                     ' Peek comes before Dequeue, so an item leaves the queue only after the Host
                     ' accepts it. A failed send leaves it at the head to be retried on the next
                     ' pass.
                     If _ConnCtl.SubmitObservation(_TagObsQueue.Peek) Then
                        Dim TagObs As TagObservation = _TagObsQueue.Dequeue
                        RaiseEvent TagObservationSent(Me, _FileManager.Count)
                     End If
                  End If
                  If (Not _TagActQueue.IsEmpty) Then
                     If _ConnCtl.SubmitActivity(_TagActQueue.Peek) Then
                        _TagActQueue.Dequeue()
                        RaiseEvent TagObservationSent(Me, _FileManager.Count)
                     End If
                  End If
               Else
                  If (Not _TagObsQueue.IsEmpty) Then
                     ' Each pass moves at most one item from each queue into the store.
                     _FileManager.Add(_TagObsQueue.Dequeue)
                     RaiseEvent TagObservationStored(Me, _FileManager.Count)
                  End If
                  If (Not _TagActQueue.IsEmpty) Then
                     _FileManager.Add(_TagActQueue.Dequeue)
                     RaiseEvent TagObservationStored(Me, _FileManager.Count)
                  End If
               End If

               If Not (_UserLookup Is Nothing) And (DateTime.Now > NextUpdateCheckTimestamp) Then
                  ' A failed sync is retried after 30 s. A successful one is checked again after 1
                  ' minute.
                  If (_UserLookup.SyncTables()) Then
                     NextUpdateCheckTimestamp = DateTime.Now.AddMinutes(1)
                  Else
                     NextUpdateCheckTimestamp = DateTime.Now.AddSeconds(30)
                  End If
               End If

               ' A stop request is acted on only here, after this pass's work is done. A stop
               ' request also ends the wait below early.
               If Me.StopEvent.WaitOne(0, False) Then
                  Stopping = True
               Else
                  Dim WaitTime As Integer
                  If _ConnCtl.IsConnected Then
                     ' While stored items remain, the short wait lets the backlog drain at about
                     ' one item per pass. For example, 500 stored items take roughly 50 s when no
                     ' other event wakes the loop.
                     If _FileManager.IsEmpty Then WaitTime = MaxWaitTime Else WaitTime = 100
                  Else
                     ' set wait interval to value so the socket Wait
                     ' has a chance to time out and go into the 
                     ' reconnect protocol
                     WaitTime = CInt(_ConnectRetryInterval - SocketWatch.ElapsedMilliseconds)
                     If (WaitTime <= 0) Then WaitTime = 100
                  End If

                  EventId = WaitHandle.WaitAny(Events, WaitTime, False)
                  ' Which handle fired does not matter, because every pass checks all sources.
                  ' Only a timeout is treated differently.
                  If EventId = WaitHandle.WaitTimeout Then
                     ' nothing happened: report the station status as a heartbeat
                     If CurrentlyConnected Then
                        ' The heartbeat is sent only after a full idle wait. A failed heartbeat
                        ' forces a disconnect, so the next pass sees the drop and starts the retry
                        ' timer.
                        If Not _ConnCtl.SendStatusReport(UpTime, _StationIsEnabled, _StationIsRunning, _ReaderIsOnLine) Then
                           _ConnCtl.Disconnect()
                           CurrentlyConnected = False
                        End If
                     End If
                  End If
               End If
            Catch ex As Exception
               Logger.LogMessage(Logger.LogLevel.Info, _
                                 "Exception in HostControl.ThreadMain: {0}", _
                                 ex)
            End Try
         Loop While Not Stopping
         ' The connection and the store are closed only here, after the loop ends. The store was
         ' opened at the start of ThreadMain.
         If _ConnCtl.IsConnected Then
            _ConnCtl.Disconnect()
         End If
         _FileManager.Shutdown()
      End Sub
   End Class
End Namespace
