Imports System.Web
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

#Region "File handling "

    'start file download
    Public Sub startDownload(ByVal sfolder As String, ByVal sfilename As String)
        Dim filepath As String
        If Not MasterFunctions.isFeatureReady(StringTable.GetString(116350)) Then    ' checking registration
            formerror = StringTable.GetString(192041) & MasterFunctions.notreadymessage
            Exit Sub
        End If

        If sfolder = StringTable.GetString(25191) Then ' export folder
            sfolder = pdexportfolder
        End If

        If sfolder = StringTable.GetString(29420) Then ' images folder
            sfolder = pdimagesfolder
        End If

        'SECURITY ISSUES
        If getWebConfigSetting(StringTable.GetString(225)) = StringTable.GetString(2142) And adminlevel = -1 Then
        ElseIf Not (Left(sfolder, 1) = StringTable.GetString(2142)) And Not (Left(sfolder, 2) = StringTable.GetString(46618)) Then
            sfolder = StringTable.GetString(46618) & sfolder
        End If
        If Not (Right(sfolder, 1) = StringTable.GetString(2142)) Then
            sfolder = sfolder & StringTable.GetString(2142)
        End If
        If Right(LCase(sfilename), 4) = StringTable.GetString(192116) Or Right(LCase(sfilename), 4) = StringTable.GetString(192125) Or Right(LCase(sfilename), 4) = StringTable.GetString(192134) Or Right(LCase(sfilename), 4) = StringTable.GetString(192143) Or Right(LCase(sfilename), 4) = StringTable.GetString(192152) Then
            showError(0, "", "", StringTable.GetString(192161), "")
            Exit Sub
        End If
        ' SECURITY...  AVOID HACKERS EXPLOITING THE WORLD

        Dim dfile As System.IO.FileInfo
        filepath = System.Web.HttpContext.Current.Server.MapPath(sfolder & sfilename)
        If Not isInsideFolder(System.Web.HttpContext.Current.Server.MapPath(sfolder), filepath) Then
            showError(0, StringTable.GetString(192446), StringTable.GetString(192473), StringTable.GetString(192502), "")
            Exit Sub
        End If
        dfile = New System.IO.FileInfo(filepath)

        If dfile.Exists Then
            HttpContext.Current.Response.Clear()
            HttpContext.Current.Response.AddHeader(StringTable.GetString(192286), StringTable.GetString(192325) & dourlencode(dfile.Name))
            HttpContext.Current.Response.AddHeader(StringTable.GetString(192368), dfile.Length.ToString)
            HttpContext.Current.Response.ContentType = StringTable.GetString(192397)
            HttpContext.Current.Response.WriteFile(dfile.FullName)
            HttpContext.Current.Response.End()
        Else
            showError(0, StringTable.GetString(192446), StringTable.GetString(192473), StringTable.GetString(192502), "")
        End If
    End Sub


    ' It should be used for large files and when an error cuts the downloading when buffering is enabled.
    'start file download (optimized to enable large file download with ISAPI Windows 2000 Dot net filter patch)
    Public Sub startDownloadChunks(ByVal sfolder As String, ByVal sfilename As String)
        Dim filepath As String
        If Not MasterFunctions.isFeatureReady(StringTable.GetString(116350)) Then    ' checking registration
            formerror = StringTable.GetString(192041) & MasterFunctions.notreadymessage
            Exit Sub
        End If

        If sfolder = StringTable.GetString(25191) Then ' export folder
            sfolder = pdexportfolder
        End If

        If sfolder = StringTable.GetString(29420) Then ' images folder
            sfolder = pdimagesfolder
        End If

        'SECURITY ISSUES
        If getWebConfigSetting(StringTable.GetString(225)) = StringTable.GetString(2142) And adminlevel = -1 Then
        ElseIf Not (Left(sfolder, 1) = StringTable.GetString(2142)) And Not (Left(sfolder, 2) = StringTable.GetString(46618)) Then
            sfolder = StringTable.GetString(46618) & sfolder
        End If
        If Not (Right(sfolder, 1) = StringTable.GetString(2142)) Then
            sfolder = sfolder & StringTable.GetString(2142)
        End If
        If Right(LCase(sfilename), 4) = StringTable.GetString(192116) Or Right(LCase(sfilename), 4) = StringTable.GetString(192125) Or Right(LCase(sfilename), 4) = StringTable.GetString(192134) Or Right(LCase(sfilename), 4) = StringTable.GetString(192143) Or Right(LCase(sfilename), 4) = StringTable.GetString(192152) Then
            showError(0, "", "", StringTable.GetString(192161), "")
            Exit Sub
        End If
        ' SECURITY...  AVOID HACKERS EXPLOITING THE WORLD

        Dim dfile As System.IO.FileInfo
        filepath = HttpContext.Current.Server.MapPath(sfolder & sfilename)
        If Not isInsideFolder(HttpContext.Current.Server.MapPath(sfolder), filepath) Then
            showError(0, StringTable.GetString(192446), StringTable.GetString(192473), StringTable.GetString(192502), "")
            Exit Sub
        End If
        dfile = New System.IO.FileInfo(filepath)

        If dfile.Exists Then

            Dim iStream As System.IO.Stream = Nothing
            Dim sentData As Boolean = False
            ' Buffer to read 10K bytes in chunk:
            Dim Buffer(10000) As Byte
            ' Total bytes to read:
            Dim dataToRead As Long

            Try
                ' Open the file.
                iStream = New System.IO.FileStream(dfile.FullName, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
                ' Total bytes to read:
                dataToRead = iStream.Length
                ' Read the bytes.

                HttpContext.Current.Response.ContentType = StringTable.GetString(192397)
                HttpContext.Current.Response.AddHeader(StringTable.GetString(192286), StringTable.GetString(192325) & dourlencode(dfile.Name))
                HttpContext.Current.Response.AddHeader(StringTable.GetString(192368), dfile.Length.ToString)

                While dataToRead > 0
                    ' Verify that the client is connected.
                    If HttpContext.Current.Response.IsClientConnected Then
                        ' Read the data in buffer.
                        Dim lengthRead As Integer = iStream.Read(Buffer, 0, 10000)
                        ' Write the data to the current output stream.
                        HttpContext.Current.Response.OutputStream.Write(Buffer, 0, lengthRead)
                        ' Flush the data to the output.
                        HttpContext.Current.Response.Flush()
                        sentData = True
                        Buffer = New [Byte](10000) {}
                        dataToRead = dataToRead - lengthRead
                    Else
                        'prevent infinite loop if user disconnects
                        dataToRead = -1
                    End If
                End While
            Catch ex As System.Exception
                ' Trap the error, if any. Once data was sent, the short body signals the failure.
                If Not sentData Then
                    HttpContext.Current.Response.ClearHeaders()
                    HttpContext.Current.Response.Write(StringTable.GetString(192646) & ex.Message)
                End If
            Finally
                If Not IsNothing(iStream) Then
                    ' Close the file.
                    iStream.Close()
                End If
                HttpContext.Current.Response.Close()
            End Try

            HttpContext.Current.Response.End()
        Else
            showError(0, StringTable.GetString(192446), StringTable.GetString(192473), StringTable.GetString(192502), "")
        End If
    End Sub

    ' Returns a table containing a list of file in folder filtered by a letter and optionally an image name+
    Public Function adminListFiles(ByVal sfolder As String, ByVal sletter As String, ByVal simage As String) As String
        Dim allfiles As String()
        sletter = sletter & "" ' avoid null
        Dim tfolders, tfiles As String
        Dim strb As System.Text.StringBuilder
        Dim filename As String
        If sfolder = StringTable.GetString(25191) Then ' export folder
            tfolders = pdexportfolder
        ElseIf sfolder = StringTable.GetString(29420) Then ' images folder
            If demomode = StringTable.GetString(491) Then
                sletter = StringTable.GetString(29420)
            End If
            tfolders = pdimagesfolder
        Else ' no folder set
            Return ""
        End If
        tfiles = System.Web.HttpContext.Current.Server.MapPath(StringTable.GetString(46618) & tfolders)
        allfiles = System.IO.Directory.GetFiles(tfiles)

        strb = New System.Text.StringBuilder(2048)
        Dim file As String
        Dim n As Integer = 0
        For Each file In allfiles
            n += 1
            filename = System.IO.Path.GetFileName(file)
            If Left(LCase(filename), 1) = LCase(sletter) Or sletter = StringTable.GetString(121255) Then
                strb.Append(StringTable.GetString(192663))
                strb.Append(StringTable.GetString(192700)).Append(filename).Append(StringTable.GetString(134398)).Append(sfolder).Append(StringTable.GetString(192775))
                strb.Append(filename).Append(StringTable.GetString(6453))
                strb.Append(StringTable.GetString(192784)).Append(System.IO.File.GetLastWriteTime(tfiles + System.IO.Path.GetFileName(file)).ToString()).Append(StringTable.GetString(5944))
                strb.Append(StringTable.GetString(192821)).Append(CStr(n)).Append(StringTable.GetString(96873)).Append(filename).Append(StringTable.GetString(63422))
                strb.Append(StringTable.GetString(192932))
            End If
        Next
        pdcount = n
        Return strb.ToString
    End Function

    Public Sub adminDeleteFile(ByVal sfolder As String, ByVal sfilename As String)
        Dim filepath As String
        If Not MasterFunctions.isFeatureReady(StringTable.GetString(116350)) Then    ' checking registration
            showError(0, "", "", StringTable.GetString(192977) & MasterFunctions.notreadymessage, "")
            Exit Sub
        End If

        If sfolder = StringTable.GetString(25191) Then ' export folder
            sfolder = pdexportfolder
        ElseIf sfolder = StringTable.GetString(29420) Then ' images folder
            sfolder = pdimagesfolder
        Else ' no folder set
            Exit Sub
        End If

        Dim dfile As System.IO.FileInfo
        filepath = System.Web.HttpContext.Current.Server.MapPath(StringTable.GetString(46618) & sfolder & sfilename)
        If Not isInsideFolder(System.Web.HttpContext.Current.Server.MapPath(StringTable.GetString(46618) & sfolder), filepath) Then
            formerror = formerror & sfilename & StringTable.GetString(193071)
            Exit Sub
        End If
        dfile = New System.IO.FileInfo(filepath)

        If dfile.Exists Then
            dfile.Delete()
            formerror = formerror & sfilename & StringTable.GetString(193040)
        Else
            formerror = formerror & sfilename & StringTable.GetString(193071)

        End If
    End Sub

    ' Returns true when the physical file path lies within the physical folder path
    Private Function isInsideFolder(ByVal folderpath As String, ByVal filepath As String) As Boolean
        Dim basepath As String = System.IO.Path.GetFullPath(folderpath)
        If Not basepath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            basepath = basepath & System.IO.Path.DirectorySeparatorChar
        End If
        Return System.IO.Path.GetFullPath(filepath).StartsWith(basepath, System.StringComparison.OrdinalIgnoreCase)
    End Function

    ' Returns a table containing a list of images in folder filtered by a letter and an image name
    Public Function adminListImages(ByVal sletter As String, ByVal simage As String) As String
        Dim tfiles As String
        tfiles = System.Web.HttpContext.Current.Server.MapPath(StringTable.GetString(46618) & pdimagesfolder)
        If demomode = StringTable.GetString(491) Then
            sletter = StringTable.GetString(29420)
        End If
        Dim allfiles As String() = System.IO.Directory.GetFiles(tfiles)
        Dim strb As System.Text.StringBuilder
        strb = New System.Text.StringBuilder(2048)
        strb.Append(StringTable.GetString(16666))
        Dim file As String
        Dim filename As String
        For Each file In allfiles
            filename = System.IO.Path.GetFileName(file)
            If Left(LCase(filename), 1) = LCase(sletter) Or sletter = StringTable.GetString(121255) Then
                If simage = StringTable.GetString(1408) Then
                    strb.Append(StringTable.GetString(193106))
                    strb.Append(StringTable.GetString(193167) + filename + StringTable.GetString(192775))
                    strb.Append(StringTable.GetString(193232) + pdimagesfolder + filename + StringTable.GetString(193259))
                    strb.Append(StringTable.GetString(63308))
                    strb.Append(StringTable.GetString(20878))
                    strb.Append(StringTable.GetString(193167) + filename + StringTable.GetString(192775))
                    strb.Append(filename)
                    strb.Append(StringTable.GetString(63308))
                    strb.Append(StringTable.GetString(5944))
                Else
                    strb.Append(StringTable.GetString(193332))
                    strb.Append(StringTable.GetString(193167) + filename + StringTable.GetString(192775))
                    strb.Append(filename)
                    strb.Append(StringTable.GetString(63308))
                    strb.Append(StringTable.GetString(5944))
                End If

            End If
        Next
        strb.Append(StringTable.GetString(193399))
        Return strb.ToString
    End Function


#End Region

End Class
End Namespace
