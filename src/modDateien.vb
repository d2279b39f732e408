''' <summary>
''' File helpers of the daily run: the write check of the data folder, the log file, the MD5 of a
''' file and the extraction of an embedded database.
''' </summary>
Module modDateien

    ''' <summary>
    ''' True when strDatei can be written in strPfad; with strDatei "" a test file is written and
    ''' removed again.
    ''' </summary>
    Public Function CheckWriteAble(ByVal strPfad As String, ByVal strDatei As String) As Boolean
        Dim bolTestDatei As Boolean = (strDatei = "")

        If bolTestDatei Then
            strDatei = "SollaVo" & Guid.NewGuid().ToString("N") & ".tmp"
        End If

        Try
            Using fsDatei As New IO.FileStream(strPfad & "\" & strDatei, IO.FileMode.Append, IO.FileAccess.Write)
            End Using
            If bolTestDatei Then
                IO.File.Delete(strPfad & "\" & strDatei)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends the run's text, and a line end, to the log file strDatei.
    ''' </summary>
    Public Sub WriteLog(ByVal strText As String, ByVal strDatei As String)
        IO.File.AppendAllText(strDatei, strText & vbNewLine)
    End Sub

    ''' <summary>
    ''' Writes the bytes of the resource strResource as strDatei into strPfad. On an error no file
    ''' is written, which the caller checks.
    ''' </summary>
    Public Sub MakeExtractDB(ByVal strResource As String, ByVal strPfad As String, ByVal strDatei As String)
        Try
            IO.File.WriteAllBytes(IO.Path.Combine(strPfad, strDatei), CType(My.Resources.ResourceManager.GetObject(strResource), Byte()))
        Catch ex As Exception
        End Try
    End Sub
End Module

Module modMD5

    ''' <summary>
    ''' The MD5 of the file's content as 32 lower-case hex digits.
    ''' </summary>
    Public Function MD5FileHash(ByVal strDatei As String) As String
        Using md5Datei As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create(), fsDatei As IO.FileStream = IO.File.OpenRead(strDatei)
            Return BitConverter.ToString(md5Datei.ComputeHash(fsDatei)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function
End Module
