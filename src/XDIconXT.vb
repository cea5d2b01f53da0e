Imports System.IO
Imports System.Net
Imports System.IO.Compression


Public Class XDIconXT
    Dim fs As FileStream
    Dim CentralOffset As Integer
    Dim CentralSize As Integer
    Dim TotalEntries As Integer

    Dim str_logfile = "extrlogfile.txt"
    Dim sourcefile As String = ""
    Dim searchfile As String = ""

    Dim extrfolder As String = ""
    Dim mode = ""
    Dim filelist As New List(Of List(Of String))
    Dim srcfilesize As Integer = 0

    Public Function xtractfile(srcfile As String, srchfile As String, extrfldr As String) As String
        'this function is called by outside routines to unzip the seared file out of the input zip file and place it in the extract folder
        'This function identifies the soucefile type and selects an appropriate method of fetching the file and then unzips it into the specified file in the specifed local folder.
        'If successful unzipping can return the unzipped file path.


        'set values passed through the function to global values
        sourcefile = srcfile
        searchfile = srchfile.ToString()
        extrfolder = extrfldr

        str_logfile = extrfolder & "\extrlogfile.txt"       'set the unique logfile name for this extract folder
        If System.IO.File.Exists(str_logfile) Then          'delete any old extract log file
            Try
                System.IO.File.Delete(str_logfile)
            Catch ex As Exception
                'do nothing if old file cannot be deleted.
            End Try
        End If

        Dim rt As Byte()
        Dim result As String
        result = "False"                                    'set default failure return value

        'logging input settings
        Logit(sourcefile.ToString)      'log the sourcefile as set by the input file
        Logit(searchfile)               'log the searchfile as set by the input file
        Logit(extrfolder & vbCrLf)

        'check that critical inputs are filled
        If (sourcefile.Length = 0) Then Return result
        If (searchfile.Length = 0) Then Return result
        If (extrfolder.Length = 0) Then Return result

        'if there is no extract folder then return failure
        If Not My.Computer.FileSystem.DirectoryExists(extrfolder) Then
            Logit("Extract folder not accessible")
            Return result
        End If

        'set the mode based on the source file type for downstream use.
        If LCase(sourcefile).StartsWith("http") Then
            mode = "WEB"
            Logit("Filesource= " & mode & " URL: " & sourcefile)
            rt = TryCast(getwebstream(sourcefile), Byte())
        Else
            mode = "UNC"
            Logit("Filesource= " & mode & " Path: " & sourcefile)
            rt = TryCast(GetFileStream(sourcefile), Byte())
        End If

        If rt IsNot Nothing AndAlso rt.Count > 0 Then result = getrecords(rt)
        If fs IsNot Nothing Then fs.Close()

        Logit("Load function Success: " & result)
        Return result
    End Function

    Public Function getfilelist(srcfile As String) As List(Of List(Of String))
        'this function gets a listing of all the files in the xdsread file zip table of contents in a simple list of lists for processing outside.

        'Sets the source file parameter for local use.
        sourcefile = srcfile

        'create the file listing array
        Dim filelist As List(Of List(Of String))

        Dim rt As Byte()
        Dim result As String
        result = "False"

        'if sourcefile was provided
        If Not (sourcefile.Length = 0) Then

            'call the appropriate function to open the file and store it in a memory stream.
            If LCase(sourcefile).StartsWith("http") Then
                mode = "WEB"
                rt = TryCast(getwebstream(sourcefile), Byte())
            Else
                mode = "UNC"
                rt = TryCast(GetFileStream(sourcefile), Byte())
            End If

            'if the stream file is open
            If rt IsNot Nothing AndAlso rt.Length > 0 Then filelist = getrecordsasList(rt) 'get the list of files from the stream file.
            If fs IsNot Nothing Then fs.Close()

            'return listing of files as is.
            Return filelist
        Else
            Return filelist
        End If

    End Function

    Public Function getsrcfilesize(srcfile As String) As Integer

        sourcefile = srcfile

        If (sourcefile.Length = 0) Then Return -1

        Dim rc As Byte()
        If LCase(sourcefile).StartsWith("http") Then
            mode = "WEB"
            rc = TryCast(getwebstream(sourcefile), Byte())
        Else
            mode = "UNC"
            rc = TryCast(GetFileStream(sourcefile), Byte())
            If fs IsNot Nothing Then fs.Close()
        End If
        Return srcfilesize

    End Function

    Private Function getwebstream(f As String)

        'Note source file handle needs to be gotten to know where in file streaming is happening
        Dim ba() As Byte
        Dim offset, readbytes As Integer
        Dim trysize As Integer = 256
        Dim totalsize As Integer
        Dim req As HttpWebRequest
        Dim wresp As HttpWebResponse
        Try
            req = HttpWebRequest.Create(f)
            req.Method = "HEAD"
            wresp = req.GetResponse()
            totalsize = wresp.ContentLength
            wresp.Close()
            req = HttpWebRequest.Create(f)
            req.AddRange(totalsize - (trysize + 22), totalsize - 1)
            wresp = req.GetResponse()
        Catch e As Exception
            MsgBox(e.Message, MsgBoxStyle.Exclamation)
            Return False
        End Try
        ReDim ba(CInt(wresp.ContentLength))
        readbytes = readall(ba, 0, CInt(wresp.ContentLength), wresp.GetResponseStream)
        wresp.Close()
        If readbytes = 0 Then Return False   'its a small file exit

        offset = FindCentralDir(ba, 0)

        If offset Then ' got central directory, set up pointers etc.
            Dim br As BinaryReader
            req = HttpWebRequest.Create(f)
            req.AddRange(CentralOffset, CentralOffset + CentralSize)
            wresp = req.GetResponse()
            If wresp.ContentLength = 0 Then wresp.Close() : Return False
            Dim sr As Stream = wresp.GetResponseStream()
            br = New BinaryReader(sr)
            ba = (br.ReadBytes(CInt(wresp.ContentLength)))
            wresp.Close()
            Return ba
        Else
            Return False
        End If

    End Function

    Private Function GetFileStream(f As String)

        'Note source file handle needs to be gotton to know where in file streaming is happening
        If Not File.Exists(sourcefile) Then
            MsgBox("Sourcefile: " & sourcefile & " not accessible", MsgBoxStyle.Exclamation)
            Return False
        End If

        Dim fileinfo As New FileInfo(f)
        Dim filesize As Long = fileinfo.Length
        fs = New FileStream(f, FileMode.Open, FileAccess.Read)
        fs.Position = filesize - 279
        Dim br = New BinaryReader(fs)
        Dim ba() As Byte = br.ReadBytes(279)

        Dim offset = FindCentralDir(ba, 0)
        If offset Then ' got central directory, set up pointers etc.
            fs.Position = CentralOffset
            ba = br.ReadBytes(CentralSize + 12)
            Return ba
        Else
            Return False
        End If

    End Function

    Private Function getrecords(ba() As Byte)

        Dim matchnames As Integer = 0
        Dim pos As Integer = 0
        While matchnames < TotalEntries
            If ba(pos) = &H50 Then
                If ba(pos + 1) = &H4B And ba(pos + 2) = &H1 And ba(pos + 3) = &H2 Then ' yes have central dir entry
                    Dim namesize As Short = makeshort(ba, pos + 28)
                    Dim extrasize As Short = makeshort(ba, pos + 30)
                    Dim commentsize As Short = makeshort(ba, pos + 32)

                    Dim mstype As Short = makeshort(ba, pos + 10)
                    Dim msdostime As Integer = makeint(ba, pos + 12)
                    Dim crc32 As Integer = makeint(ba, pos + 16)
                    Dim comprsize As Integer = makeint(ba, pos + 20)
                    Dim uncomsize As Integer = makeint(ba, pos + 24)

                    'filename begins here
                    Dim fn = ByteArrayToString(ba, (pos + 46), (pos + 46 + namesize - 1))
                    Dim fnstripped = Mid(fn, InStrRev(fn, "/") + 1) ' get filename unstripped of directories

                    matchnames = matchnames + 1
                    pos = pos + 46        ' skip to next entry

                    If LCase(fnstripped) = LCase(searchfile) Then
                        'capture the Zip64 sizes and offset as int64 long
                        Dim uncompsize = ByteArrayToInt64(ba, pos + namesize, pos + namesize + 7)
                        Dim uncompsize1 = CLng((uncompsize / 2 ^ 32))
                        Dim compsize = ByteArrayToInt64(ba, pos + namesize + 8, pos + namesize + 15)
                        Dim compsize1 = CLng((compsize / 2 ^ 32))
                        Dim offset2 = ByteArrayToInt64(ba, pos + namesize + 16, pos + namesize + 23)
                        Dim offset1 = CLng((offset2 / 2 ^ 32))
                        'disknumber 4 bytes start poisition 30,size 4

                        Dim matchresult = getendofrec(ba, pos)
                        pos = matchresult
                        'if we have a match then

                        'get the local data and crc here and store for processing
                        Select Case mode
                            Case Is = "UNC"
                                'Read the file header at the offset point in the file.
                                fs.Position = offset1
                                Dim br = New BinaryReader(fs)
                                Dim ba2() As Byte = (br.ReadBytes(CInt(compsize1 + 256)))
                                Dim nl = makeshort(ba2, 26)
                                Dim el = makeshort(ba2, 28)
                                Dim csz = 30 + nl + el
                                fs.Position = csz + offset1
                                ba2 = (br.ReadBytes(CInt(compsize1)))
                                Dim ms = New MemoryStream(ba2)
                                Dim extfilepath = extrfolder & "\" & fnstripped
                                If Not IsInFolder(extrfolder, extfilepath) Then Return False

                                If Decompress(extfilepath, ms) Then Return True
                                Return False

                            Case Is = "WEB"
                                Dim breq As HttpWebRequest = HttpWebRequest.Create(sourcefile)
                                breq.AddRange(offset1, offset1 + compsize1 + 256)
                                Dim wresp As HttpWebResponse = breq.GetResponse()
                                Dim sr As Stream = wresp.GetResponseStream()
                                Dim br = New BinaryReader(sr)
                                Dim ba2() = (br.ReadBytes(wresp.ContentLength))
                                wresp.Close()
                                Dim nl = makeshort(ba2, 26)
                                Dim el = makeshort(ba2, 28)
                                Dim csz = 30 + nl + el
                                Dim baout() = GetSubByteArray(ba2, csz, csz + compsize1 - 1)
                                Dim ms = New MemoryStream(baout)
                                Dim extfilepath = extrfolder & "\" & fnstripped
                                If Not IsInFolder(extrfolder, extfilepath) Then Return False

                                If Decompress(extfilepath, ms) Then Return True
                                Return False

                        End Select

                    End If


                Else
                    pos = pos + 1
                End If
            Else
                pos = pos + 1
            End If
        End While
        Return False
    End Function

    Private Function FindCentralDir(bb() As Byte, i As Integer) As Integer
        Dim last As Integer = i + 279
        While i <> last
            If bb(i) = &H50 Then
                If bb(i + 1) = &H4B And bb(i + 2) = &H6 And bb(i + 3) = &H6 Then ' yes have central dir
                    CentralSize = makeint(bb, i + 40)
                    CentralOffset = makeint(bb, i + 48)
                    TotalEntries = makeshort(bb, i + 32)
                    srcfilesize = CentralOffset + CentralSize
                    Return -1
                Else
                    i = i + 4
                End If
            Else
                i = i + 1
            End If
        End While
        Return 0
    End Function

    Private Function IsInFolder(folder As String, filepath As String) As Boolean
        Try
            Dim basePath As String = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim fullPath As String = Path.GetFullPath(filepath)
            Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function GetSubByteArray(ByRef ByteArray() As Byte, ByRef StartIndex As Int32, ByRef EndIndex As Int32) As Byte()

        Dim outByteArray(EndIndex - StartIndex) As Byte

        For i As Integer = StartIndex To EndIndex
            outByteArray(i - StartIndex) = ByteArray(i)
        Next i
        Return outByteArray
    End Function




    Private Function makeint(bb As Byte(), pos As Integer) As Integer
        Dim x As Integer

        x = BitConverter.ToInt32(bb, pos)
        Return x
    End Function


    Private Function makeshort(bb As Byte(), pos As Integer) As Short
        Dim x As Short

        x = BitConverter.ToInt16(bb, pos)
        Return x
    End Function

    Private Function makeint64(bb As Byte(), pos As Integer) As Int64
        Dim x As Int64
        Try
            x = BitConverter.ToInt64(bb, pos)
        Catch ex As Exception
            Return 0
        End Try
        Return x
    End Function
    Private Function getendofrec(bb() As Byte, pos As Integer) As Integer
        Dim endoffset As Integer = 0
        For i = pos To bb.Length - 47
            If (bb(i) = &H50) Then
                If (bb(i + 1) = &H4B And bb(i + 2) = &H1 And bb(i + 3) = &H2) Then
                    endoffset = i
                    Return endoffset
                End If

            End If
        Next

    End Function
    'distilled from the ByteArrayToAscii function here: https://msdn.microsoft.com/en-us/library/ms131061.aspx

    Private Function ByteArrayToString(ByRef ByteArray() As Byte, ByRef StartIndex As Int32, ByRef EndIndex As Int32) As String
        Dim result As String
        Dim outByteArray(EndIndex - StartIndex) As Byte

        For i As Integer = StartIndex To EndIndex
            outByteArray(i - StartIndex) = ByteArray(i)
        Next i

        result = System.Text.Encoding.UTF8.GetString(outByteArray) 'msdn.microsoft.com/en us/ms131061.aspx
        Return result

    End Function

    Private Function ByteArrayToInt64(ByRef ByteArray() As Byte, ByRef StartIndex As Int32, ByRef EndIndex As Int32) As Int64
        Dim result As Int64
        Dim outByteArray(EndIndex - StartIndex) As Byte
        For i As Integer = StartIndex To EndIndex
            outByteArray(i - StartIndex) = ByteArray(i)
        Next i
        result = makeint64(outByteArray, 0)  'msdn.microsoft.com/en-us/ms131061.aspx
        Return result
    End Function

    Private Function Decompress(fi As String, infile As MemoryStream) As String
        Using infile

            Using outFile As FileStream = File.Create(fi)

                Using decompressor As DeflateStream = New DeflateStream(infile, CompressionMode.Decompress)
                    Try
                        decompressor.CopyTo(outFile)
                        Return "True"
                    Catch e As Exception
                        MsgBox(e.Message, MsgBoxStyle.Exclamation)
                        Return "False"
                    End Try

                End Using
            End Using
        End Using

    End Function

    Private Sub Logit(msg As String)

        Try
            Dim fs As New FileStream(str_logfile, FileMode.Append, FileAccess.Write)
            Dim logout As New StreamWriter(fs)
            logout.Write(msg & vbCrLf)
            logout.Close()
            fs.Close()
        Catch e As Exception
        End Try

    End Sub

    Private Function readall(bb As Byte(), p As Integer, count As Integer, s As Stream)
        Dim tot As Integer = 0
        Do While (tot < count)
            Dim rd = s.Read(bb, p, count - tot)
            If rd <= 0 Then
                Return tot ' end reached
            End If
            tot = tot + rd
            p = p + rd
        Loop
        Return tot
    End Function

    Public Function getrecordsasList(ba() As Byte) As List(Of List(Of String))
        Dim matchnames As Integer = 0
        Dim pos As Integer = 0

        getrecordsasList = New List(Of List(Of String))

        For c = 0 To TotalEntries - 1
            getrecordsasList.Add(New List(Of String))
        Next

        While matchnames < TotalEntries
            If ba(pos) = &H50 Then
                If ba(pos + 1) = &H4B And ba(pos + 2) = &H1 And ba(pos + 3) = &H2 Then ' yes have central dir entry
                    Dim mstype As Short = makeshort(ba, pos + 10)
                    Dim msdostime As Integer = makeint(ba, pos + 12)
                    Dim crc32 As Integer = makeint(ba, pos + 16)
                    Dim comprsize As Integer = makeint(ba, pos + 20)
                    Dim uncomsize As Integer = makeint(ba, pos + 24)

                    Dim namesize As Short = makeshort(ba, pos + 28)
                    Dim extrasize As Short = makeshort(ba, pos + 30)
                    Dim commentsize As Short = makeshort(ba, pos + 32)

                    pos = pos + 46        ' skip to next entry

                    'filename begins here
                    'get the filename
                    Dim fn = ByteArrayToString(ba, pos, (pos + namesize - 1))

                    Dim fnstripped = Mid(fn, InStrRev(fn, "/") + 1) ' get filename stripped of directories

                    'get the offset
                    Dim uncompsize = ByteArrayToInt64(ba, pos + namesize, pos + namesize + 7)
                    Dim uncompsize1 = CLng((uncompsize / 2 ^ 32))
                    Dim compsize = ByteArrayToInt64(ba, pos + namesize + 8, pos + namesize + 15)
                    Dim compsize1 = CLng((compsize / 2 ^ 32))
                    Dim offset2 = ByteArrayToInt64(ba, pos + namesize + 16, pos + namesize + 23)
                    Dim offset1 = CLng((offset2 / 2 ^ 32))
                    'diskno = 4 bytes start poisition 30,size 4

                    'At this point we have the filename and the offset within the zip for the local header and file data.
                    getrecordsasList.Item((matchnames)).Add(fnstripped) 'add the filename
                    getrecordsasList.Item((matchnames)).Add(fn)  'add the filename
                    getrecordsasList.Item((matchnames)).Add(CStr(uncompsize1)) 'add the uncompressed size
                    getrecordsasList.Item((matchnames)).Add(CStr(compsize1))     'add compressed size 
                    getrecordsasList.Item((matchnames)).Add(CStr(crc32))    'add the crc32
                    getrecordsasList.Item((matchnames)).Add(CStr(offset1))      'add the offset.


                    matchnames = matchnames + 1

                    Dim matchresult = getendofrec(ba, pos)
                    pos = matchresult
                    If matchresult = 0 Then Exit While   'if no endofrec indicator found then exit while loop.

                Else
                    pos = pos + 1
                End If
            Else
                pos = pos + 1
            End If

        End While


        Return getrecordsasList
    End Function


    Public Function xtractfileoffset(srcfile As String, srchfile As String, foffset As Long, compsize As Long, extrfldr As String) As String
        'this function stand alone extracts the file given the file, compressed offset and compressed size from any file cable of listing the critical info and streaming output.

        'Sets the source input parameters for local use.
        sourcefile = srcfile
        extrfolder = extrfldr
        searchfile = srchfile.ToString

        Dim extfilepath As String = extrfldr & "\" & srchfile

        Dim ms As MemoryStream
        Dim fs As FileStream
        Dim breq As HttpWebRequest
        Dim wresp As HttpWebResponse

        Dim result As String
        result = "False"

        'for shortcut note - this initial version is a monolithic function

        'if sourcefile was provided
        If (sourcefile.Length = 0) Then Return result     'If source file is not filled then exit
        If (searchfile.Length = 0) Then Return result         'if the file to be extracted is not filled then exit.
        If (extrfolder.Length = 0) Then Return result         'if the extraction folder is not filled then exit.

        'check if extract folder is accessible
        If Not My.Computer.FileSystem.DirectoryExists(extrfolder) Then
            Logit("Extract folder not accessible")
            Return result
        End If

        'set mode
        If LCase(sourcefile).StartsWith("http") Then
            mode = "WEB"
        Else
            mode = "UNC"
        End If

        If Not IsInFolder(extrfolder, extfilepath) Then Return result

        Select Case mode 'if it is a UNC files source
            Case Is = "WEB"
                'Read the file header at the offset point in the file using a web request.
                breq = HttpWebRequest.Create(sourcefile)
                breq.UserAgent = "Quavavex AppV5Browser"

                'Header Cracking
                'only works with downloadable xdsread files. Web streams have a local file header directly in front of the file data stream.
                breq.AddRange(foffset, foffset + compsize + 256)
                wresp = breq.GetResponse()
                Dim sr As Stream = wresp.GetResponseStream()

                'fetch the bytes from the stream this allows reading of the file data from the response.
                'resize array to appropriate file size
                If wresp.ContentLength < 1 Then
                    wresp.Close()
                    sr.Close()
                    breq.Abort()
                    Return "False"
                End If
                Dim br = New BinaryReader(sr)
                Dim ba() = (br.ReadBytes(wresp.ContentLength))

                Dim nl = makeshort(ba, 26)
                Dim el = makeshort(ba, 28)
                Dim csz = 30 + nl + el

                'The file data follows directly after this initial header and filename.
                ms = New MemoryStream(ba, csz, compsize) 'skip the header and filename and put just the data into a memory stream for processing
                Try
                    wresp.Close()
                    wresp.Dispose()
                Catch ex As Exception
                End Try

            Case Is = "UNC"

                fs = New FileStream(srcfile, FileMode.Open, FileAccess.Read)
                fs.Position = foffset

                Dim br = New BinaryReader(fs)
                Dim ba() As Byte = (br.ReadBytes(compsize + 256))
                Dim nl = makeshort(ba, 26)
                Dim el = makeshort(ba, 28)
                Dim csz = 30 + nl + el

                'Read starting after the filename directly to the end of the file. And turn into a stream.
                ms = New MemoryStream(ba, csz, compsize) 'skip the header and put just the data into a memory stream for processing
                fs.Close()
        End Select

        'decompress the stream
        result = Decompress(extfilepath, ms)
        'return the result
        ms.Close()
        Return result

    End Function

    Public Function GetFile1460(srcfile As String, srchfile As String, foffset As Long, compsize As Long, extrfldr As String) As String
        'this function stand alone extracts the file given the file, compressed offset and compressed size from any file cable of listing the critical info and streaming output.

        'Sets the source input parameters for local use.
        sourcefile = srcfile
        extrfolder = extrfldr
        searchfile = srchfile.ToString

        Dim extfilepath As String = extrfldr & "\" & srchfile

        Dim ms As MemoryStream
        Dim fs As FileStream
        Dim breq As HttpWebRequest
        Dim wresp As HttpWebResponse

        Dim result As String
        result = "False"

        'for shortcut note - this initial version is a monolithic function

        'if sourcefile was provided
        If (sourcefile.Length = 0) Then Return result     'If source file is not filled then exit
        If (searchfile.Length = 0) Then Return result         'if the file to be extracted is not filled then exit.
        If (extrfolder.Length = 0) Then Return result         'if the extraction folder is not filled then exit.

        'check if extract folder is accessible
        If Not My.Computer.FileSystem.DirectoryExists(extrfolder) Then
            Logit("Extract folder not accessible")
            Return result
        End If

        'set mode
        If LCase(sourcefile).StartsWith("http") Then
            mode = "WEB"
        Else
            mode = "UNC"
        End If

        If Not IsInFolder(extrfolder, extfilepath) Then Return result

        'Create the memory stream that will combine the file data and return for decompression and saving.
        ms = New MemoryStream
        'Memorystream is used to put the source files together upto the max allowable packet size send and do the decompression on it. This also allows standardized decompression of files from multiple source locations.

        Select Case mode 'if it is a UNC files source
            Case Is = "WEB"
                'Read the file header at the offset point in the file using a web request.
                breq = HttpWebRequest.Create(sourcefile)
                breq.UserAgent = "Quavavex AppV5Browser"
                breq.MaximumResponseHeadersLength = -1
                breq.ReadWriteTimeout = 200000
                breq.ContentType = "text/xml"

                'Header Cracking
                'only works with downloadable xdsread files. Web streams have a local file header directly in front of the file data stream.
                'read the header at the offset point and parse out the start and stop points for the compress data.
                breq.AddRange(foffset, foffset + 256)
                wresp = breq.GetResponse()
                Dim sr As Stream = wresp.GetResponseStream()

                'fetch the bytes from the stream this allows reading of the file data from the response.
                'resize array to appropriate file size
                Dim br = New BinaryReader(sr)
                Dim ba() = (br.ReadBytes(wresp.ContentLength))

                Dim nl = makeshort(ba, 26)
                Dim el = makeshort(ba, 28)
                Dim csz = 30 + nl + el

                'make file transfer variables for the file in serversice packets
                Dim totlen As Integer = CInt(compsize)

                'The file data follows directly after the initial header and filename. Assumes that at extraction the header + space was already created
                Dim readcounter As Integer
                'readcounter= number of bytes remaining until end of file. if readcounter < void than change length to final bytes.

                'reset the web stream current position to the beginning of the compressed file data 
                wresp.Close()
                wresp.Dispose()
                breq.Abort()

                readcounter = 1460 'size read amount
                Dim rstart As Long = foffset + csz
                Dim rend As Long = foffset + csz + readcounter - 1
                Dim ba1460() As Byte
                If compsize > 1460 Then
                    Do While totlen <> 0
                        ba1460 = fetch1460(sourcefile, rstart, rend)
                        ms.Write(ba1460, 0, readcounter)          'write readcounter number of bytes into the memory stream
                        totlen = totlen - readcounter            'subtract remaining bytes written to memory stream
                        rstart = rstart + readcounter            'increment the file pointer. (offset+header+ start of bytes written so far)
                        If totlen < 1460 Then                    'if there are more bytes left than the free space left in the memory stream
                            readcounter = totlen                 'then set the readcounter to the remaining size. 
                            rend = rend + totlen
                        Else
                            readcounter = 1460                   'set readcounter back to it prestart value
                            rend = rend + readcounter            'increment the range end poisition.
                        End If

                    Loop
                Else
                    ba1460 = fetch1460(sourcefile, foffset + csz, foffset + csz + compsize)
                    ms = New MemoryStream(ba1460)
                End If

                Try
                    wresp.Close()
                    wresp.Dispose()
                Catch ex As Exception
                End Try

            Case Is = "UNC"

                fs = New FileStream(srcfile, FileMode.Open, FileAccess.Read)
                fs.Position = foffset

                Dim br = New BinaryReader(fs)
                Dim ba() As Byte = (br.ReadBytes(compsize + 256))
                Dim nl = makeshort(ba, 26)
                Dim el = makeshort(ba, 28)
                Dim csz = 30 + nl + el

                'Read starting after the filename directly to the end of the file. And turn into a stream.
                fs.Position = foffset + csz
                ba = (br.ReadBytes(compsize))
                ms = New MemoryStream(ba)
        End Select

        'decompress the stream
        ms.Position = 0
        result = Decompress(extfilepath, ms)

        'return the result
        ms.Close()

        If mode = "UNC" Then
            Try
                fs.Close()
            Catch ex As Exception
            End Try
        End If

        Return result

    End Function

    Private Function fetch1460(srcfile As String, offsetstart As Long, offsetend As Long) As Byte()
        Dim ba() As Byte
        Dim breq As HttpWebRequest
        Dim wresp As HttpWebResponse

        breq = HttpWebRequest.Create(sourcefile)
        breq.UserAgent = "Quavavex AppV5Browser"
        breq.MaximumResponseHeadersLength = -1
        breq.ReadWriteTimeout = 200000

        'For filedown / streaming using http get, servers may vary the allowable range.
        breq.ContentType = "text/xml"

        breq.AddRange(offsetstart, offsetend)
        wresp = breq.GetResponse()
        Dim sr As Stream = wresp.GetResponseStream()

        'fetch the bytes from the stream this allows reading of the file data from the response.

        Dim br = New BinaryReader(sr)
        ba = (br.ReadBytes(wresp.ContentLength))
        wresp.Close()

        Return ba

    End Function

End Class
