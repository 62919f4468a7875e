Imports RenleTro.Logger
Imports RenleTro.RFID.ThingMagic

Namespace QualityValidation

''' <summary>
''' The station's settings.
''' </summary>
Public Module sysSettings

    ''' <summary>
    ''' Reads the saved settings; False when they cannot be read (the defaults are then used).
    ''' </summary>
    Public Function Load() As Boolean
        Try
            My.Settings.Reload()
            Return My.Settings.ComPort IsNot Nothing
        Catch ex As Exception
            RenleTro.Logger.Log(LogLevel.Warning, "Settings: {0}", ex.Message)
            Return False
        End Try
    End Function

    Public ReadOnly Property ComPort() As String
        Get
            Return My.Settings.ComPort
        End Get
    End Property

    Public ReadOnly Property Antennas() As Antennas
        Get
            Return My.Settings.Antennas
        End Get
    End Property

End Module

''' <summary>
''' The program's log: the day's log file of AppLogger.
''' </summary>
Public Module sysLog

    ''' <summary>
    ''' Marks the start of this run in the log file.
    ''' </summary>
    Public Sub WriteToLogFile()
        RenleTro.Logger.Log(LogLevel.Information, "{0} {1}", My.Application.Info.ProductName, My.Application.Info.Version)
    End Sub

    Public Sub WriteLog(ByVal Message As String)
        RenleTro.Logger.Log(LogLevel.Information, "{0}", Message)
    End Sub

    Public Sub WriteLog(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object)
        RenleTro.Logger.Log(Level, Fmt, Params)
    End Sub

End Module

''' <summary>
''' What the operator did in this session: a text and the values that go with it, in the log.
''' </summary>
Public Module SessionLog

    Public Sub Log(ByVal Level As LogLevel, ByVal Text As String, ByVal ParamArray Values() As Object)
        RenleTro.Logger.Log(Level, "{0}", String.Join(" ", {Text}.Concat(Values.Select(Function(Value) Convert.ToString(Value))).Where(Function(Part) Not String.IsNullOrEmpty(Part))))
    End Sub

End Module

Public Module LogStrings
    Public Const ReaderOptionsPrinterEnabled As String = "Options: the printer is used."
    Public Const ReaderOptionsPrinterDisabled As String = "Options: the printer is not used."
End Module

''' <summary>
''' The printer the station prints its labels on.
''' </summary>
Public Module GlobalPrinter

    Private mPrinter As Drawing.Printing.PrintDocument

    ''' <summary>
    ''' Releases the printer; the next print takes it anew with the current settings.
    ''' </summary>
    Public Sub DoneWithPrinter()
        If mPrinter IsNot Nothing Then
            mPrinter.Dispose()
            mPrinter = Nothing
        End If
    End Sub

End Module

Public NotInheritable Class Config

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The reader control uses the reader that CurrentReader names and, where RequireReaderInfo is
    ''' set, the reader has identified itself.
    ''' </summary>
    Public Shared Function IsCurrentReaderConfigurationValid(ByVal Info As ReaderInformation, ByVal CurrentReader As String, ByVal RequireReaderInfo As Boolean) As Boolean
        If RequireReaderInfo AndAlso Info Is Nothing Then Return False
        Return String.Equals(M5eControl.Instance.PortName, CurrentReader, StringComparison.OrdinalIgnoreCase)
    End Function

End Class

''' <summary>
''' Text with values; a value that is missing shows as N/A.
''' </summary>
Public Module NAString

    Public Function FormatString(ByVal Fmt As String, ByVal ParamArray Values() As Object) As String
        Return String.Format(Fmt, Values.Select(Function(Value) If(String.IsNullOrEmpty(Convert.ToString(Value)), "N/A", Value)).ToArray())
    End Function

End Module

End Namespace
