' Appends messages to \Temp\debug.txt on the current drive and skips a message equal to the last
' one stored. When the log grows past 1 MiB, it is rotated to debug.bak. ConditionalDelete removes
' a file only when it is larger than both a caller's limit and 1000 bytes.
Option Explicit On
Imports System.IO
Module debug
    Private LastDebug As String = ""
    Private TempCreated As String = ""

    Sub Debug(ByVal DebugString As String) 'Used for any debugging purposes
        On Error Resume Next
        If LastDebug = "" Or LastDebug <> DebugString Then
            ' The flag is set before the directory is created, so creation is attempted only once
            ' per process.
            If TempCreated <> "true" Then
                TempCreated = "true"
                System.IO.Directory.CreateDirectory("\Temp")
            End If
            DebugString = Trim(DebugString)
            If DebugString <> "" Then
                If Right(DebugString, 2) <> vbCrLf Then DebugString = DebugString & vbCrLf
                Dim sw As StreamWriter
                If File.Exists("\Temp\debug.txt") = False Then
                    sw = File.CreateText("\Temp\debug.txt")
                Else
                    'chk size of file:
                    Dim fi As System.IO.FileInfo = New System.IO.FileInfo("\Temp\debug.txt")
                    Dim bytesize As Integer = fi.Length
                    ' Beyond 1048576 bytes, the old backup is replaced by the current log, and
                    ' AppendText then starts a new debug.txt.
                    If bytesize > 1048576 Then
                        If File.Exists("\Temp\debug.bak") = True Then File.Delete("\Temp\debug.bak")
                        File.Move("\Temp\debug.txt", "\Temp\debug.bak")
                        File.Delete("\Temp\debug.txt")
                    End If
                    sw = File.AppendText("\Temp\debug.txt")
                End If
                sw.AutoFlush = True
                sw.Write(DebugString)
                sw.Flush()
                sw.Close()
                sw = Nothing
                LastDebug = DebugString
            End If
        End If
        Err.Clear()
    End Sub
    Sub ConditionalDelete(ByVal FilePath As String, ByVal MaxLen As Long)
        On Error Resume Next
        Dim fi As System.IO.FileInfo = New System.IO.FileInfo(FilePath)
        Dim bytesize As Integer = fi.Length
        Err.Clear()
        If File.Exists(FilePath) = True Then
            ' A file of 1000 bytes or less is never deleted: with MaxLen 500, an 800-byte file is
            ' kept. MaxLen 0 or less disables deletion, and a missing file is left alone.
            If bytesize > MaxLen And MaxLen > 0 And bytesize > 1000 Then
                File.Delete(FilePath)
            End If
        End If
        fi = Nothing
        Err.Clear()
    End Sub
End Module
