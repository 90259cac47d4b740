' Appends text lines to one shared log file, app.log beside the application unless LogFile is
' changed, and opens the file in append mode for each message. Failures show a message box and are
' not thrown to the caller.
Option Strict On

Imports System.IO

Public Class Logger

    Private Shared LogPath As String = Application.StartupPath & "\app.log"

    Public Shared Property LogFile() As String
        Get
            Return LogPath
        End Get
        Set(ByVal value As String)
            Dim fi As New FileInfo(value)
            If Not fi.Directory.Exists Then
                MsgBox("Logger.LogFile: Path does not exist!", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Logger Error")
            End If
            LogPath = value
        End Set
    End Property

    Public Shared Sub Log(ByVal msg As String)
        Try
            ' Opening the file for each message keeps no handle between calls, and FileMode.Append
            ' creates the file when it is absent.
            Dim sw As New StreamWriter(File.Open(LogPath, FileMode.Append))
            sw.WriteLine(msg)
            sw.Close()
        Catch ex As Exception
            MsgBox("Logger.Log:" & vbCrLf & ex.ToString, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Logger Error")
        End Try
    End Sub

End Class
