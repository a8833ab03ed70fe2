Imports System
Imports System.IO
Imports IOStream = System.IO
Imports System.Data
Imports System.Text
''' <summary>
''' Keeps one file open for the object's lifetime; FileShare.ReadWrite lets other handles, including
''' the one in ReadAll, open it at the same time.
''' </summary>
Public Class tsoNet
    Private oFileStream As FileStream
    Private sFile As String

    Sub New(ByVal sFileName As String)
        Me.sFile = sFileName
        ' An existing file keeps its content and writing starts at offset 0, so Writeline before
        ' Clear overwrites from the start.
        Me.oFileStream = New FileStream(sFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
    End Sub

    Private Sub Terminate()
        Me.Close()
    End Sub

    Public Sub Clear()
        oFileStream.SetLength(0)
        ' Truncating does not move the position, so it is reset to make the next Writeline start
        ' at offset 0.
        oFileStream.Seek(0, SeekOrigin.Begin)
    End Sub

    Public Sub Close()
        ' Close the file
        If oFileStream Is Nothing Then Exit Sub
        If gDebugLog = True Then
            If oFileStream.CanRead = True Then
                xapGlobal.hsWritelog("draviNor Debug", "TSONet Close " & Me.sFile & " ,FileLength=" & oFileStream.Length)
            Else
                xapGlobal.hsWritelog("draviNor Debug", "TSONet Close " & Me.sFile & " Cannot be read")
            End If
        End If

        ' Close the file
        oFileStream.Close()
        oFileStream.Dispose()
        ' Cleared so a second Close exits at the Nothing check.
        oFileStream = Nothing
    End Sub

    Public Sub Writeline(ByVal s As String)
        ' Create a byte array of the information to write to the file.
        Dim ascii As ASCIIEncoding = New ASCIIEncoding
        ' Each line is ASCII text ending in CR LF.
        Dim bArray() As Byte = ascii.GetBytes(s & vbCrLf)

        ' Write the data to the file.
        oFileStream.Write(bArray, 0, bArray.Length)
        ' Flushed so ReadAll's separate stream and other processes see the bytes at once.
        oFileStream.Flush()
    End Sub

    Public Function ReadAll() As String
        Dim s As String = ""
        Try
            ' Builds the data array and load it from the file.
            Dim bArray(oFileStream.Length - 1) As Byte
            Dim a As Integer = oFileStream.Length
            Dim i As Integer
            Dim count As Integer = 0
            ' A second stream reads from offset 0 without moving oFileStream, where Writeline
            ' continues.
            Using fs2 As New FileStream(sFile, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                Do While a > 0
                    i = fs2.Read(bArray, count, a)
                    ' Zero means end of file, such as a file shortened by another handle; unread bytes
                    ' stay zero.
                    If i = 0 Then Exit Do
                    count += i
                    a -= i
                Loop
            End Using
            a = bArray.Length
            If gDebugLog = True Then
                xapGlobal.hsWritelog("draviNor Debug", "ReadAll " & sFile & " ,Length=" & CStr(a) & ", FileLength=" & oFileStream.Length)
            End If

            ' Creates the encoding object so we can convert
            ' the byte array into the string to display.
            Dim ascii As ASCIIEncoding = New ASCIIEncoding

            ' Use the object just created to display the string
            ' by passing the byte array to the GetString function.
            s = ascii.GetString(bArray)

        Catch ex As FileNotFoundException
            ' Only a missing file is caught; other IO errors reach the caller.
            xapGlobal.hsWritelog("draviNor", "tsoNet ReadAll " & ex.Message)
        End Try
        Return s
    End Function

End Class
