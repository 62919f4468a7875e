' Copies embedded assemblies out of the executing assembly's manifest resources and hands them to
' the runtime when it cannot resolve a reference. ExtractAndRegisterAssemblies decodes a packed
' table of records. Records whose marker field matches a fixed string are written as files beside
' the executing assembly. The others go into _referencedAssemblies as pairs of assembly name and
' resource suffix. It then hooks AppDomain.AssemblyResolve, whose handler looks up the requested
' name, decodes the matching resource and any symbols resource, loads the image from memory or
' from a temp file, and caches the result in _cachedAssemblies.
Imports System.IO
Imports System.Reflection


Namespace Sentinels

Friend NotInheritable Class EmbeddedAssemblyLoader
    ''' <summary>
    ''' Maps a requested full assembly name to the Assembly the resolve handler already loaded. It
    ''' also serves as the lock object that serializes resolution.
    ''' </summary>
    Private Shared ReadOnly _cachedAssemblies As New Hashtable
    ''' <summary>
    ''' Maps an assembly name to the suffix of the manifest resource holding its image, and is
    ''' filled only by ExtractAndRegisterAssemblies. Hashtable.Add throws on a duplicate key, so a
    ''' name repeated in the table, or a second call to that method, raises an exception.
    ''' </summary>
    Private Shared ReadOnly _referencedAssemblies As New Hashtable

    ''' <summary>
    '''   Loads the assemblies.
    ''' </summary>
    Friend Shared Sub ExtractAndRegisterAssemblies()
        Dim xoredString As String = "ﾱﾐﾍﾋﾗﾚﾍﾑﾾﾏﾚﾇￓ" & ChrW(&HFFDF) & _
            "ﾩﾚﾍﾌﾖﾐﾑￂￍ" & ChrW(&HFFD1) & _
            "ￎ" & ChrW(&HFFD1) & _
            "ￋ" & ChrW(&HFFD1) & _
            "ￏￓ" & ChrW(&HFFDF) & _
            "ﾼﾊﾓﾋﾊﾍﾚￂﾑﾚﾊﾋﾍﾞﾓￓ" & ChrW(&HFFDF) & _
            "ﾯﾊﾝﾓﾖﾜﾴﾚﾆﾫﾐﾔﾚﾑￂﾑﾊﾓﾓﾟﾘﾈﾋﾭﾦￊﾾﾏﾜﾅﾷﾦﾗﾗﾷﾓﾩﾏﾙﾪﾛﾘￂￂﾟﾱﾐﾍﾋﾗﾚﾍﾑﾾﾏﾚﾇ" & ChrW(&HFFD1) & _
            "ﾼﾞﾝﾖﾑﾚﾫﾭﾾﾼﾴ" & ChrW(&HFFD1) & _
            "ﾾﾨﾼￓ" & ChrW(&HFFDF) & _
            "ﾩﾚﾍﾌﾖﾐﾑￂￌ" & ChrW(&HFFD1) & ChrW(&HFFC8) & ChrW(&HFFD1) & _
            "ￋ" & ChrW(&HFFD1) & _
            "ￏￓ" & ChrW(&HFFDF) & _
            "ﾼﾊﾓﾋﾊﾍﾚￂﾑﾚﾊﾋﾍﾞﾓￓ" & ChrW(&HFFDF) & _
            "ﾯﾊﾝﾓﾖﾜﾴﾚﾆﾫﾐﾔﾚﾑￂﾑﾊﾓﾓﾟﾦ" & ChrW(&HFFC9) & _
            "ﾚￎﾴﾕￇﾵￌﾦￍﾮﾰﾮﾗￋﾹﾒￋﾗￔﾾￂￂﾟﾱﾐﾍﾋﾗﾚﾍﾑﾾﾏﾚﾇ" & ChrW(&HFFD1) & _
            "ﾹﾫﾻﾶￓ" & ChrW(&HFFDF) & _
            "ﾩﾚﾍﾌﾖﾐﾑￂￍ" & ChrW(&HFFD1) & _
            "ￏ" & ChrW(&HFFD1) & _
            "ￌ" & ChrW(&HFFD1) & _
            "ￏￓ" & ChrW(&HFFDF) & _
            "ﾼﾊﾓﾋﾊﾍﾚￂﾑﾚﾊﾋﾍﾞﾓￓ" & ChrW(&HFFDF) & _
            "ﾯﾊﾝﾓﾖﾜﾴﾚﾆﾫﾐﾔﾚﾑￂﾑﾊﾓﾓﾟￊﾘﾭﾝﾚﾝﾚﾓﾬ" & ChrW(&HFFC8) & _
            "ﾪﾪﾯﾥﾏﾆﾭﾑￍﾗﾑﾘￂￂﾟﾱﾐﾍﾋﾗﾚﾍﾑﾾﾏﾚﾇ" & ChrW(&HFFD1) & _
            "ﾭﾹﾶﾻ" & ChrW(&HFFD1) & _
            "ﾺﾯﾼﾘﾓﾐﾝﾞﾓￓ" & ChrW(&HFFDF) & _
            "ﾩﾚﾍﾌﾖﾐﾑￂￍ" & ChrW(&HFFD1) & _
            "ￎ" & ChrW(&HFFD1) & _
            "ￊ" & ChrW(&HFFD1) & _
            "ￏￓ" & ChrW(&HFFDF) & _
            "ﾼﾊﾓﾋﾊﾍﾚￂﾑﾚﾊﾋﾍﾞﾓￓ" & ChrW(&HFFDF) & _
            "ﾯﾊﾝﾓﾖﾜﾴﾚﾆﾫﾐﾔﾚﾑￂﾑﾊﾓﾓﾟﾈ" & ChrW(&HFFD0) & _
            "ﾌﾗﾳﾊﾧﾚￊﾌￔﾔﾉﾋﾨﾮﾱﾏﾆﾻﾧﾮￂￂﾟﾱﾐﾍﾋﾗﾚﾍﾑﾾﾏﾚﾇ" & ChrW(&HFFD1) & _
            "ﾭﾹﾶﾻ" & ChrW(&HFFD1) & _
            "ﾫﾗﾖﾑﾘﾲﾞﾘﾖﾜￓ" & ChrW(&HFFDF) & _
            "ﾩﾚﾍﾌﾖﾐﾑￂￍ" & ChrW(&HFFD1) & _
            "ￎ" & ChrW(&HFFD1) & _
            "ￏ" & ChrW(&HFFD1) & _
            "ￏￓ" & ChrW(&HFFDF) & _
            "ﾼﾊﾓﾋﾊﾍﾚￂﾑﾚﾊﾋﾍﾞﾓￓ" & ChrW(&HFFDF) & _
            "ﾯﾊﾝﾓﾖﾜﾴﾚﾆﾫﾐﾔﾚﾑￂﾑﾊﾓﾓﾟￊﾛﾵﾥﾚﾯﾜﾅﾓￊￊￌﾖﾹﾆﾗﾜﾮﾞﾱﾌﾈￂￂ"
        ' Each character at the chosen positions is replaced by its bitwise complement, masked to
        ' 16 bits, which turns the stored text into the table. The start index and step both come
        ' from ResourceData.
        Dim xorKey() As Char = xoredString.ToCharArray()

        For index As Integer = ResourceData.ReadInt32(7920) To xorKey.Length - 1 Step ResourceData.ReadInt32(7924)
            Dim xorValue As Char = xorKey(index)
            xorKey(index) = ChrW((Not AscW(xorValue)) And &HFFFF)
        Next

        xoredString = New [String](xorKey)

        ' The decoded text is split on one separator character taken from ResourceData, and the
        ' parts are then walked as fixed-size records.
        Dim resourceLines As String() = xoredString.Split(New [Char]() {ChrW(ResourceData.ReadInt32(7936))})

        ' With fewer parts than the minimum count, no record is processed, but the resolve handler
        ' below is still attached.
        If resourceLines IsNot Nothing AndAlso resourceLines.Length >= ResourceData.ReadInt32(7940) Then
            ' Index points at the first field of each record. A field at a fixed offset is
            ' compared with a marker string to choose between extracting the record to disk and
            ' registering it for on-demand resolution.
            For index As Integer = ResourceData.ReadInt32(7944) To resourceLines.Length - 1 Step ResourceData.ReadInt32(7984)
                If String.Equals(resourceLines(index + ResourceData.ReadInt32(7948)), StringTable.ReadString(11892)) Then
                    ' Any failure while extracting, such as an unwritable directory or an
                    ' unreadable resource, is swallowed so the remaining records are still
                    ' handled.
                    Try
                        Dim nowAsm As Assembly = Assembly.GetExecutingAssembly()
                        ' The extracted file goes into the executing assembly's own directory,
                        ' named by the record's first field.
                        Dim targetPath As String = Path.Combine(Path.GetDirectoryName(nowAsm.Location), resourceLines(index))

                        ' An existing file is never overwritten, so once extracted, a file stays
                        ' as it is across later runs.
                        If Not File.Exists(targetPath) Then
                            For Each manifestName As String In nowAsm.GetManifestResourceNames()
                                If manifestName.EndsWith(resourceLines(index + ResourceData.ReadInt32(7956))) Then

                                    Dim assemblyDll As Stream = nowAsm.GetManifestResourceStream(manifestName)
                                    ' The raw resource bytes pass through ResourceDecoder, with a
                                    ' mode value from ResourceData, before they are written out.
                                    Dim assemblyBytes As Byte() = ResourceDecoder.DecodeStreamSafe(ResourceData.ReadInt32(7960), assemblyDll)

                                    Using fileOut As New FileStream(targetPath, CType(ResourceData.ReadInt32(7964), FileMode), CType(ResourceData.ReadInt32(7968), FileAccess))
                                        fileOut.Write(assemblyBytes, 0, assemblyBytes.Length)
                                    End Using

                                    assemblyDll.Close()
                                End If
                            Next
                        End If
                    Catch
                    End Try

                Else
                    ' Registers the name-to-suffix pair that
                    ' TryToFindAssemblyOrModuleInEmbeddedResources later looks up.
                    _referencedAssemblies.Add(resourceLines(index), resourceLines(index + ResourceData.ReadInt32(7980)))
                End If
            Next
        End If

        ' The handler is attached only after the table is filled, and each call to this method
        ' attaches it once more.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf TryToFindAssemblyOrModuleInEmbeddedResources
    End Sub

    ''' <summary>
    ''' Writes the image into a named subfolder of the user's temp directory and returns the path.
    ''' If the file already exists, its contents are kept as they are and the same path is returned.
    ''' </summary>
    Private Shared Function WriteAssemblyToTempFile(ByVal assemblyImage As Byte(), ByVal folderName As String, ByVal fileName As String, ByVal fileExtension As String) As String
        folderName = Path.Combine(Path.GetTempPath(), folderName)
        Dim filePath As String = Path.Combine(folderName, fileName & fileExtension)

        If Not File.Exists(filePath) Then
            Directory.CreateDirectory(folderName)
            Dim fileOut As FileStream = New FileStream(filePath, CType(ResourceData.ReadInt32(7988), FileMode), CType(ResourceData.ReadInt32(7992), FileAccess))
            fileOut.Write(assemblyImage, 0, assemblyImage.Length)
            fileOut.Close()
        End If

        Return filePath
    End Function

    ''' <summary>
    ''' Returns Nothing for any unregistered name, which leaves the resolution to other handlers or
    ''' lets the runtime fail as usual.
    ''' </summary>
    Private Shared Function TryToFindAssemblyOrModuleInEmbeddedResources(ByVal sender As Object, ByVal requestedAssembly As ResolveEventArgs) As [Assembly]
        ' Holding the lock across lookup, load and cache insertion stops two threads asking for
        ' the same name from both loading it and then colliding on Hashtable.Add.
        SyncLock _cachedAssemblies
            Dim retVal As Assembly = Nothing
            Dim requestedAssemblyFullName As String = requestedAssembly.Name

            Dim resourceSuffix As String = String.Empty

            ' Matching is an exact, case-sensitive comparison of the full display name, so a
            ' request whose version or culture text differs does not match.
            For Each key As String In _referencedAssemblies.Keys
                If String.Equals(key, requestedAssemblyFullName) Then
                    retVal = TryCast(_cachedAssemblies(key), [Assembly])
                    If retVal IsNot Nothing Then
                        ' found an assembly that was previously searched for,
                        ' directly return it from our cache:
                        Return retVal
                    End If

                    resourceSuffix = TryCast(_referencedAssemblies(key), String)

                    Exit For
                End If
            Next

            ' An empty suffix means no registered key matched.
            If resourceSuffix.Length = 0 Then
                Return Nothing
            End If

            Dim currentAssembly As [Assembly] = [Assembly].GetExecutingAssembly()
            For Each resourceName As String In currentAssembly.GetManifestResourceNames()
                ' The first resource whose name ends with the suffix is used, and the method
                ' returns from inside this branch.
                If resourceName.EndsWith(resourceSuffix) Then
                    Dim embeddedAssemblyStream As Stream = currentAssembly.GetManifestResourceStream(resourceName)
                    Dim embeddedAssemblyImage As Byte() = ResourceDecoder.DecodeStreamSafe(ResourceData.ReadInt32(8004), embeddedAssemblyStream)
                    Dim symbolsImage As Byte() = Nothing

                    Try
                        ' The symbols resource is found by a longer suffix. Any failure here only
                        ' means the assembly is loaded without symbols.
                        resourceSuffix = resourceSuffix & StringTable.ReadString(11895)
                        For Each symbolsResourceName As String In currentAssembly.GetManifestResourceNames()
                            If symbolsResourceName.EndsWith(resourceSuffix) Then
                                Dim symbolsStream As Stream = currentAssembly.GetManifestResourceStream(symbolsResourceName)
                                symbolsImage = ResourceDecoder.DecodeStreamSafe(ResourceData.ReadInt32(8012), symbolsStream)
                            End If
                        Next
                    Catch ex As Exception
                    End Try

                    Dim needsLoadFromFile As Boolean = False

                    ' Loading from bytes comes first, and a failure with symbols retries without
                    ' them. FileLoadException or BadImageFormatException switches to writing a
                    ' temp file and calling LoadFrom, while any other exception escapes the
                    ' handler.
                    Try
                        If symbolsImage Is Nothing Then
                            retVal = [Assembly].Load(embeddedAssemblyImage)
                        Else
                            Try
                                retVal = [Assembly].Load(embeddedAssemblyImage, symbolsImage)
                            Catch ex As Exception
                                retVal = [Assembly].Load(embeddedAssemblyImage)
                            End Try
                        End If
                    Catch generatedExceptionName As FileLoadException
                        needsLoadFromFile = True
                    Catch ex As BadImageFormatException
                        needsLoadFromFile = True
                    End Try

                    If needsLoadFromFile Then
                        Dim assemblyShortName As String = GetShortAssemblyName(requestedAssemblyFullName)
                        ' The extended resource suffix doubles as the temp subfolder name, and the
                        ' short assembly name as the file's base name.
                        Dim assemblyFilePath As String = WriteAssemblyToTempFile(embeddedAssemblyImage, resourceSuffix, assemblyShortName, StringTable.ReadString(11898))
                        If symbolsImage IsNot Nothing Then
                            ' The symbols file is placed beside the assembly file under the same
                            ' base name, with its own extension.
                            Dim symbolsFilePath As String = WriteAssemblyToTempFile(symbolsImage, resourceSuffix, assemblyShortName, StringTable.ReadString(11907))
                        End If
                        retVal = [Assembly].LoadFrom(assemblyFilePath)
                    End If

                    ' Cached under the requested full name, so a repeat request returns at the
                    ' cache check without decoding again.
                    _cachedAssemblies.Add(requestedAssemblyFullName, retVal)
                    Return retVal
                End If
            Next

            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' Finds the first separator character taken from ResourceData. When its position p reaches the
    ''' threshold, the name is cut to p characters starting at an offset also taken from
    ''' ResourceData; otherwise the name is returned unchanged.
    ''' </summary>
    Private Shared Function GetShortAssemblyName(ByVal assemblyFullName As String) As String
        Dim separatorPosition As Integer = assemblyFullName.IndexOf(ChrW(ResourceData.ReadInt32(8036)))
        If separatorPosition >= ResourceData.ReadInt32(8040) Then
            assemblyFullName = assemblyFullName.Substring(ResourceData.ReadInt32(8044), separatorPosition)
        End If
        Return assemblyFullName
    End Function

End Class

End Namespace
