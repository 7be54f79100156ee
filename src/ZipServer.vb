' Wraps SharpZipLib to test, list, extract and create ZIP archives, with progress shown on forms
' for the longer jobs. The module constructor first hooks assembly resolution so that the library
' DLL can be found in PfadTmp or PfadSystem. Each reading function follows the same steps: it sets
' the entry-name code page, returns its empty result if the archive is missing, and opens a
' ZipFile over a FileStream. It then applies the password, maps any exception to -1 or -2, and
' closes the archive in Finally. The two creation subs write entries at level 3 without Zip64,
' rename entries by replacing "org" with "web", and rethrow failures after releasing their
' streams.
Imports System.IO
'CHILKAT
Imports Chilkat
'NUGET
Imports ICSharpCode.SharpZipLib
Imports System.Reflection

Module ZipServer

    Sub New()
        ' Runs once, when the module is first used, so the handler is registered before any
        ' archive function does its work.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
    AddressOf MyResolveEventHandler
    End Sub

    ''' <summary>
    ''' Returns the library assembly only for names starting with "ICSharpCode"; args.Name is the
    ''' full display name, so the prefix test matches it. Returning Nothing leaves the runtime's
    ''' original load failure in place.
    ''' </summary>
    Function MyResolveEventHandler(ByVal sender As Object,
  ByVal args As ResolveEventArgs) As Assembly

        ' This handler is called only when the common language  
        '   runtime tries to bind to the assembly and fails. 

        ' If the binding failed because of ICSharpCode.SharpZipLib.dll 
        '   load it from the temporary or the system folder. 

        If args.Name.StartsWith("ICSharpCode") Then

            ' The PfadTmp copy wins over the PfadSystem copy when both exist.
            If IO.File.Exists(PfadTmp & "\ICSharpCode.SharpZipLib.dll") Then
                Return System.Reflection.Assembly.LoadFile(PfadTmp & "\ICSharpCode.SharpZipLib.dll")
            Else
                If IO.File.Exists(PfadSystem & "\ICSharpCode.SharpZipLib.dll") Then
                    Return System.Reflection.Assembly.LoadFile(PfadSystem & "\ICSharpCode.SharpZipLib.dll")
                Else
                    Return Nothing
                End If
            End If
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns 1 once the first file entry decompresses completely, 0 if the archive is missing or
    ''' holds no file entries, -1 when the message is "Invalid password", and -2 for any other
    ''' error. Decompressing the data is what makes a wrong password or damaged data surface as an
    ''' exception.
    ''' </summary>
    Public Function ZipCheck(archiveFilenameIn As String, password As String, outFolder As String) As Long

        'Returnwert -1 ist ein PW Fehler
        'Returnwert -2 ist ein allgemeiner Fehler

        Dim icsource As ICSharpCode.SharpZipLib.Zip.ZipFile = Nothing

        ' DefaultCodePage is a static library setting that controls how entry names are decoded.
        ' Every function here sets it again, so the last caller's value applies to the whole
        ' process.
        ICSharpCode.SharpZipLib.Zip.ZipConstants.DefaultCodePage = 850

        ZipCheck = 0

        If Not IO.File.Exists(archiveFilenameIn) Then
            Exit Function
        End If

        Try

            ' The stream is owned by the ZipFile from here on and is closed through IsStreamOwner
            ' in Finally.
            Dim fs As FileStream = File.OpenRead(archiveFilenameIn)
            icsource = New ICSharpCode.SharpZipLib.Zip.ZipFile(fs)

            If Not String.IsNullOrEmpty(password) Then
                ' AES encrypted entries are handled automatically 
                icsource.Password = password
            End If
            For Each entry As ICSharpCode.SharpZipLib.Zip.ZipEntry In icsource

                If Not entry.IsFile Then
                    ' Ignore directories 
                    Continue For
                End If
                ' 4K is optimum 

                Dim buffer As Byte() = New Byte(4095) {}
                Dim zipStream As Stream = icsource.GetInputStream(entry)

                ' Manipulate the output filename here as desired. 
                Dim fullZipToPath As String = Path.Combine(outFolder,
                "zipcheck.ok")

                ' Unzip file in buffered chunks. This is just as fast As unbuffered  
                '   with a MemoryStream.  
                If IO.File.Exists(fullZipToPath) = True Then IO.File.Delete(fullZipToPath)

                ' The entry is written to the fixed name zipcheck.ok in outFolder rather than its
                ' own name, so outFolder must be writable.
                Using streamWriter As FileStream = File.Create(fullZipToPath)
                    ICSharpCode.SharpZipLib.Core.StreamUtils.Copy(zipStream, streamWriter, buffer)
                End Using

                If IO.File.Exists(fullZipToPath) = True Then
                    ZipCheck += 1
                    IO.File.Delete(fullZipToPath)

                    ' Only the first file entry is tested. For example, an archive holding one
                    ' folder entry and two files skips the folder, checks the first file, and
                    ' returns 1.
                    Exit For
                End If

            Next 'entry

        Catch ex As Exception
            If ex.Message = "Invalid password" Then
                ZipCheck = -1
            Else
                ZipCheck = -2
            End If
        Finally
            If icsource IsNot Nothing Then
                ' Ensure the zip file is closed before returning.
                icsource.IsStreamOwner = True ' Makes close also shut the underlying stream 
                icsource.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns how many file entries were written. Entries whose path would land outside outFolder
    ''' are skipped and not counted. On an exception the count is replaced by -1 or -2, even though
    ''' the earlier files stay on disk.
    ''' </summary>
    Public Function ZipExtract(archiveFilenameIn As String, password As String, outFolder As String) As Long

        'Returnwert -1 ist ein PW Fehler
        'Returnwert -2 ist ein allgemeiner Fehler

        Dim icsource As ICSharpCode.SharpZipLib.Zip.ZipFile = Nothing

        ICSharpCode.SharpZipLib.Zip.ZipConstants.DefaultCodePage = 850

        ZipExtract = 0

        If Not IO.File.Exists(archiveFilenameIn) Then
            Exit Function
        End If

        Try

            Dim fs As FileStream = File.OpenRead(archiveFilenameIn)
            icsource = New ICSharpCode.SharpZipLib.Zip.ZipFile(fs)

            If Not String.IsNullOrEmpty(password) Then
                ' AES encrypted entries are handled automatically 
                icsource.Password = password
            End If
            For Each entry As ICSharpCode.SharpZipLib.Zip.ZipEntry In icsource

                If Not entry.IsFile Then
                    ' Ignore directories 
                    Continue For
                End If
                Dim entryFileName As String = entry.Name

                ' 4K is optimum 

                Dim buffer As Byte() = New Byte(4095) {}
                Dim zipStream As Stream = icsource.GetInputStream(entry)

                ' Manipulate the output filename here as desired. 
                Dim fullZipToPath As String = Path.Combine(outFolder,
                entryFileName)
                ' Entry names may contain "..". For example, outFolder "C:\out" with entry
                ' "../x.txt" resolves to "C:\x.txt", which is rejected.
                If Not IsPathInsideFolder(outFolder, fullZipToPath) Then
                    Continue For
                End If
                Dim directoryName As String = Path.GetDirectoryName(fullZipToPath)
                ' An entry named "a/b.txt" creates "C:\out\a" before the file is written. Any
                ' missing parent folders are created as needed.
                If directoryName.Length > 0 Then
                    Directory.CreateDirectory(directoryName)
                End If
                ' Unzip file in buffered chunks. This is just as fast As unbuffered  
                '   with a MemoryStream.  

                Using streamWriter As FileStream = File.Create(fullZipToPath)
                    ICSharpCode.SharpZipLib.Core.StreamUtils.Copy(zipStream, streamWriter, buffer)
                End Using 'streamWriter

                ZipExtract += 1

            Next 'entry

        Catch ex As Exception
            If ex.Message = "Invalid password" Then
                ZipExtract = -1
            Else
                ZipExtract = -2
            End If
        Finally
            If icsource IsNot Nothing Then
                ' Ensure the zip file is closed before returning.
                icsource.IsStreamOwner = True ' Makes close also shut the underlying stream 
                icsource.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Both paths are normalized before an ordinal, case-insensitive prefix test. An empty base
    ''' means the current directory.
    ''' </summary>
    Private Function IsPathInsideFolder(baseFolder As String, targetPath As String) As Boolean
        Dim basePath As String = Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), ".", baseFolder))
        ' The trailing separator keeps a sibling such as "C:\out2\f" from matching the base
        ' "C:\out".
        If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            basePath &= Path.DirectorySeparatorChar
        End If
        Dim fullPath As String = Path.GetFullPath(targetPath)
        Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns the names of the file entries in archive order. The array is empty if the archive is
    ''' missing, holds no files, or fails to read.
    ''' </summary>
    Public Function ZipGetFiles(archiveFilenameIn As String, password As String) As System.Array

        Dim theFiles(-1) As String

        Dim icsource As ICSharpCode.SharpZipLib.Zip.ZipFile = Nothing

        ICSharpCode.SharpZipLib.Zip.ZipConstants.DefaultCodePage = 850

        ZipGetFiles = theFiles

        If Not IO.File.Exists(archiveFilenameIn) Then
            Exit Function
        End If

        Try

            Dim fs As FileStream = File.OpenRead(archiveFilenameIn)
            icsource = New ICSharpCode.SharpZipLib.Zip.ZipFile(fs)

            If Not String.IsNullOrEmpty(password) Then
                ' AES encrypted entries are handled automatically 
                icsource.Password = password
            End If
            For Each entry As ICSharpCode.SharpZipLib.Zip.ZipEntry In icsource

                If Not entry.IsFile Then
                    ' Ignore directories 
                    Continue For
                End If
                ' The array grows by one slot per file, and UBound of the initial (-1) array is
                ' -1, so the first name lands at index 0.
                ReDim Preserve theFiles(UBound(theFiles) + 1)
                theFiles(UBound(theFiles)) = entry.Name

            Next 'entry

        Catch ex As Exception
            ReDim theFiles(-1)
        Finally
            If icsource IsNot Nothing Then
                ' Ensure the zip file is closed before returning.
                icsource.IsStreamOwner = True ' Makes close also shut the underlying stream 
                icsource.Close()
                ' Runs only when the ZipFile was opened. If opening the archive throws, the
                ' function returns the empty array set earlier.
                ZipGetFiles = theFiles
            End If
        End Try

    End Function

    ''' <summary>
    ''' Extracts the entry whose name exactly matches nFile to the path outFile. It returns 1 on
    ''' success and 0 if the archive or the entry is missing. Errors map to -1 or -2 as in
    ''' ZipExtract.
    ''' </summary>
    Public Function ZipExtractFile(archiveFilenameIn As String, password As String, outFile As String, nFile As String) As Long

        'Returnwert -1 ist ein PW Fehler
        'Returnwert -2 ist ein allgemeiner Fehler

        Dim icsource As ICSharpCode.SharpZipLib.Zip.ZipFile = Nothing

        ICSharpCode.SharpZipLib.Zip.ZipConstants.DefaultCodePage = 850

        ZipExtractFile = 0

        If Not IO.File.Exists(archiveFilenameIn) Then
            Exit Function
        End If

        Try

            Dim fs As FileStream = File.OpenRead(archiveFilenameIn)
            icsource = New ICSharpCode.SharpZipLib.Zip.ZipFile(fs)

            If Not String.IsNullOrEmpty(password) Then
                ' AES encrypted entries are handled automatically 
                icsource.Password = password
            End If
            Dim entry As ICSharpCode.SharpZipLib.Zip.ZipEntry = icsource.GetEntry(nFile)

            If entry Is Nothing Then Exit Function

            ' 4K is optimum 

            Dim buffer As Byte() = New Byte(4095) {}
            Dim zipStream As Stream = icsource.GetInputStream(entry)

            ' Manipulate the output filename here as desired. 
            Dim fullZipToPath As String = outFile
            Dim directoryName As String = Path.GetDirectoryName(fullZipToPath)
            ' GetDirectoryName returns an empty string for a bare file name, which means writing
            ' to the current directory without creating anything.
            If directoryName.Length > 0 Then
                Directory.CreateDirectory(directoryName)
            End If
            ' Unzip file in buffered chunks. This is just as fast As unbuffered  
            '   with a MemoryStream.  

            Using streamWriter As FileStream = File.Create(fullZipToPath)

                ' Processes pending window messages once so the UI can repaint before a copy that
                ' may take a long time.
                System.Windows.Forms.Application.DoEvents()

                ICSharpCode.SharpZipLib.Core.StreamUtils.Copy(zipStream, streamWriter, buffer)
            End Using 'streamWriter

            ZipExtractFile += 1

        Catch ex As Exception
            If ex.Message = "Invalid password" Then
                ZipExtractFile = -1
            Else
                ZipExtractFile = -2
            End If
        Finally
            If icsource IsNot Nothing Then
                ' Ensure the zip file is closed before returning.
                icsource.IsStreamOwner = True ' Makes close also shut the underlying stream 
                icsource.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Works like ZipExtractFile, but copies in 4096-byte chunks by hand and passes a running
    ''' percentage to nPB before each read.
    ''' </summary>
    Public Function ZipExtractFileWithProgress(archiveFilenameIn As String, password As String, outFile As String, nFile As String, nPB As ProgressBarEX) As Long

        'Returnwert -1 ist ein PW Fehler
        'Returnwert -2 ist ein allgemeiner Fehler

        Dim icsource As ICSharpCode.SharpZipLib.Zip.ZipFile = Nothing
        ' Declared outside Try so that Finally can close the output file when the copy fails.
        Dim fsWrite As FileStream = Nothing

        ICSharpCode.SharpZipLib.Zip.ZipConstants.DefaultCodePage = 850

        ZipExtractFileWithProgress = 0

        If Not IO.File.Exists(archiveFilenameIn) Then
            Exit Function
        End If

        Try

            Dim fs As FileStream = File.OpenRead(archiveFilenameIn)
            icsource = New ICSharpCode.SharpZipLib.Zip.ZipFile(fs)

            If Not String.IsNullOrEmpty(password) Then
                ' AES encrypted entries are handled automatically 
                icsource.Password = password
            End If
            Dim entry As ICSharpCode.SharpZipLib.Zip.ZipEntry = icsource.GetEntry(nFile)

            If entry Is Nothing Then Exit Function

            ' 4K is optimum 

            Dim buffer As Byte() = New Byte(4095) {}
            Dim zipStream As Stream = icsource.GetInputStream(entry)

            ' Manipulate the output filename here as desired. 
            Dim fullZipToPath As String = outFile
            Dim directoryName As String = Path.GetDirectoryName(fullZipToPath)
            If directoryName.Length > 0 Then
                Directory.CreateDirectory(directoryName)
            End If

            fsWrite = New FileStream(fullZipToPath, FileMode.Create, FileAccess.Write)
            Dim BytesRead As Integer
            Dim pbCount As Double = 0
            ' Percentage per chunk of the uncompressed size. For example, a Size of 10000 gives
            ' 100*4096/10000 = 40.96 per chunk, so three chunks carry data and a fourth read
            ' returns 0.
            Dim pbStep As Double = 100 * buffer.Length / entry.Size

            ' Entries smaller than one buffer, and a Size of 0 (which gives Infinity in Double
            ' division), are both capped to a single step of 100.
            If pbStep > 100 Then pbStep = 100

            ' A post-tested loop. The final pass reads 0 bytes, writes nothing, and still adds one
            ' more step to the progress value.
            Do

                pbCount += pbStep
                nPB.AddValue(CSng(pbCount))
                Application.DoEvents()

                BytesRead = zipStream.Read(buffer, 0, buffer.Length)
                fsWrite.Write(buffer, 0, BytesRead)
            Loop While BytesRead > 0

            fsWrite.Close()
            ZipExtractFileWithProgress += 1

        Catch ex As Exception
            If ex.Message = "Invalid password" Then
                ZipExtractFileWithProgress = -1
            Else
                ZipExtractFileWithProgress = -2
            End If
        Finally
            ' The output file is closed when the copy fails as well.
            If fsWrite IsNot Nothing Then fsWrite.Close()
            If icsource IsNot Nothing Then
                ' Ensure the zip file is closed before returning.
                icsource.IsStreamOwner = True ' Makes close also shut the underlying stream 
                icsource.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Creates outPathname from the files in nFileList, each read from folderName. A Form_Extract
    ''' stays open for the whole run and shows one step per file. Each file is read fully into
    ''' memory before its entry is written.
    ''' </summary>
    Public Sub ZipCreate(outPathname As String, password As String, folderName As String, nFileList As ArrayList)

        Dim F_Extract As New Form_Extract

        F_Extract.Show()

        F_Extract.InfoPB.maximumValue = nFileList.Count
        ' Tag holds the running file count as an Object, which is why it is converted with CSng on
        ' each update.
        F_Extract.InfoPB.Tag = 0

        F_Extract.Label1.Text = "Datenarchiv erstellen ..."

        F_Extract.Refresh()

        System.Windows.Forms.Application.DoEvents()

        Dim nZipStream As ICSharpCode.SharpZipLib.Zip.ZipOutputStream = Nothing
        Dim filestream As FileStream = Nothing

        Try
            nZipStream = New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(File.Create(outPathname))

            ' Sets compression level 3 on SharpZipLib's 0–9 scale.
            nZipStream.SetLevel(3)
            nZipStream.Password = password
            ' Headers are written without Zip64 extensions.
            nZipStream.UseZip64 = ICSharpCode.SharpZipLib.Zip.UseZip64.Off

            For i = 0 To nFileList.Count - 1

                F_Extract.InfoPB.Tag = CSng(F_Extract.InfoPB.Tag) + 1
                F_Extract.InfoPB.AddValue(CSng(F_Extract.InfoPB.Tag))
                F_Extract.Refresh()

                System.Windows.Forms.Application.DoEvents()

                filestream = File.OpenRead(folderName & "\" & nFileList(i).ToString)

                ' The buffer is sized to the whole file, because the upper bound is Length - 1.
                Dim filedata(CInt(filestream.Length - 1)) As Byte
                filestream.Read(filedata, 0, filedata.Length)

                ' Replace with start 1 and count -1 changes every case-sensitive occurrence. For
                ' example, "org\data.txt" becomes "web\data.txt", and "forge.txt" becomes
                ' "fwebe.txt".
                Dim nentry As New ICSharpCode.SharpZipLib.Zip.ZipEntry(Replace(nFileList(i).ToString, "org", "web", 1, -1))

                nentry.DateTime = DateTime.Now
                nentry.Size = filestream.Length
                filestream.Close()
                nZipStream.PutNextEntry(nentry)
                nZipStream.Write(filedata, 0, filedata.Length)

            Next
            ' Finish writes the central directory. Without it the archive cannot be read. Close
            ' then also closes the FileStream from File.Create.
            nZipStream.Finish()
            nZipStream.Close()

        Catch ex As Exception
            ' The open files are released, and the caller learns that the archive is missing or
            ' incomplete.
            If filestream IsNot Nothing Then filestream.Close()
            ' Throw rethrows the original exception, and Finally still closes the form.
            If nZipStream IsNot Nothing Then nZipStream.Dispose()
            Throw
        Finally
            F_Extract.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Same archive layout as ZipCreate, but each file is streamed in 4 KB chunks while SubPB shows
    ''' that file's percentage and Label1 shows its name.
    ''' </summary>
    Public Sub ZipCreateWithProgress(outPathname As String, password As String, folderName As String, nFileList As ArrayList)

        Dim F_Extract As New Form_Extract

        F_Extract.Show()

        F_Extract.InfoPB.maximumValue = nFileList.Count
        F_Extract.InfoPB.Tag = 0

        F_Extract.Label1.Text = "Datenarchiv erstellen ..."

        F_Extract.Refresh()

        System.Windows.Forms.Application.DoEvents()

        Dim nZipStream As ICSharpCode.SharpZipLib.Zip.ZipOutputStream = Nothing
        Dim filestream As Stream = Nothing

        Try
            nZipStream = New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(File.Create(outPathname))

            nZipStream.SetLevel(3)
            nZipStream.Password = password
            nZipStream.UseZip64 = ICSharpCode.SharpZipLib.Zip.UseZip64.Off

            For i = 0 To nFileList.Count - 1

                F_Extract.Label1.Text = "Datenarchiv erstellen (" & nFileList(i).ToString & ")..."
                F_Extract.InfoPB.Tag = CSng(F_Extract.InfoPB.Tag) + 1
                F_Extract.InfoPB.AddValue(CSng(F_Extract.InfoPB.Tag))

                F_Extract.SubPB.maximumValue = 100
                ' Each file's sub-progress starts at 0 and runs to a maximum of 100.
                F_Extract.SubPB.AddValue(0)
                F_Extract.SubPB.Visible = True

                F_Extract.Refresh()

                System.Windows.Forms.Application.DoEvents()

                filestream = File.OpenRead(folderName & "\" & nFileList(i).ToString)

                Dim nentry As New ICSharpCode.SharpZipLib.Zip.ZipEntry(Replace(nFileList(i).ToString, "org", "web", 1, -1))

                nentry.DateTime = DateTime.Now
                nentry.Size = filestream.Length

                nZipStream.PutNextEntry(nentry)


                Dim buffer As Byte() = New Byte(4095) {}
                ' The first chunk is read before the loop. An empty file therefore still gets an
                ' entry but writes no data, and its Infinity step is never used.
                Dim BytesRead As Integer = filestream.Read(buffer, 0, buffer.Length)

                Dim pbCount As Double = 0
                ' Percentage per chunk of the file length. For example, a 12288-byte file gives
                ' 100*4096/12288 ≈ 33.3 for each of its three chunks.
                Dim pbStep As Double = 100 * buffer.Length / filestream.Length

                If pbStep > 100 Then pbStep = 100

                Do While BytesRead > 0

                    pbCount += pbStep

                    F_Extract.SubPB.AddValue(CSng(pbCount))
                    F_Extract.Refresh()
                    Application.DoEvents()

                    nZipStream.Write(buffer, 0, BytesRead)
                    BytesRead = filestream.Read(buffer, 0, buffer.Length)
                Loop

                filestream.Close()
                ' Ends the current entry so its data is complete before the next PutNextEntry.
                nZipStream.CloseEntry()

                ' Hidden between files and shown again at the start of the next one.
                F_Extract.SubPB.Visible = False

            Next
            nZipStream.Finish()
            nZipStream.Close()

        Catch ex As Exception
            ' The open files are released, and the caller learns that the archive is missing or
            ' incomplete.
            If filestream IsNot Nothing Then filestream.Close()
            If nZipStream IsNot Nothing Then nZipStream.Dispose()
            Throw
        Finally
            F_Extract.Close()
        End Try

    End Sub


End Module
