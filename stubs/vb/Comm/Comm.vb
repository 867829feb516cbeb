' Stand-in for the serial port class NETCFDevelopersReference.Comm (not the real one, which is not
' to be had here); only the members the program calls. Port n is the device file "COM<n>" in the
' working folder, present only where the device stand-in provides that port; Output appends the
' text to it, so a receipt printed on port n lands in that file.
Imports System.IO

Namespace NETCFDevelopersReference

    Public Class Comm
        Private ReadOnly _path As String
        Private _port As StreamWriter

        ''' <summary>Baud rate, parity, data and stop bits are the line settings; a file takes none.</summary>
        Public Sub New(ByVal port As Integer, ByVal baudRate As Integer, ByVal parity As String, ByVal dataBits As Integer, ByVal stopBits As Integer)
            _path = "COM" & port
        End Sub

        ''' <summary>Opening fails, and PortOpen stays False, where the device has no such port.</summary>
        Public Property PortOpen As Boolean
            Get
                Return _port IsNot Nothing
            End Get
            Set(ByVal value As Boolean)
                If value And _port Is Nothing And File.Exists(_path) Then
                    _port = New StreamWriter(New FileStream(_path, FileMode.Append, FileAccess.Write, FileShare.ReadWrite))
                ElseIf Not value And _port IsNot Nothing Then
                    _port.Close()
                    _port = Nothing
                End If
            End Set
        End Property

        Public Sub Output(ByVal text As String)
            _port.Write(text)
            _port.Flush()
        End Sub
    End Class

End Namespace
