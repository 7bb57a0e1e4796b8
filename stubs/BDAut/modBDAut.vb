' Stand-in for the BDAut licence server (SQL Server bdaut-host.example,1433) that claActSsKey
' asks for licence texts. It always refuses: every login gets "Login failed" and no row is ever
' served. It speaks only as much TDS as SqlClient needs to receive that refusal.
Module modBDAut
    Sub Main()
        Dim lsnSvr As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 1433)
        lsnSvr.Start()
        Console.WriteLine("BDAut stand-in: listening on 127.0.0.1:1433, refusing every login")
        Do
            Using cliSql As Net.Sockets.TcpClient = lsnSvr.AcceptTcpClient()
                Try
                    Atender(cliSql.GetStream())
                Catch ex As Exception
                    Console.WriteLine("BDAut stand-in: " & ex.Message)
                End Try
            End Using
        Loop
    End Sub

    Private Sub Atender(ByVal stmCli As IO.Stream)
        Do
            ' Header: type, status, length (big-endian, header included), SPID, packet id, window.
            Dim bytCab As Byte() = Leer(stmCli, 8)
            If bytCab Is Nothing Then Exit Sub
            If Leer(stmCli, bytCab(2) * 256 + bytCab(3) - 8) Is Nothing Then Exit Sub
            Select Case bytCab(0)
                Case &H12
                    ' PRELOGIN: VERSION (6 bytes at offset 11), ENCRYPTION (1 byte at offset 17,
                    ' 2 = not supported), terminator, then the data.
                    Enviar(stmCli, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 9, 0, 0, 0, 0, 0, 2})
                Case &H10
                    ' LOGIN7: refused, and the connection is closed.
                    Enviar(stmCli, Rechazo())
                    Console.WriteLine("BDAut stand-in: login refused")
                    Exit Sub
            End Select
        Loop
    End Sub

    Private Function Rechazo() As Byte()
        Dim bytMsg As Byte() = Text.Encoding.Unicode.GetBytes("Login failed for user 'sa'.")
        Dim bytSvr As Byte() = Text.Encoding.Unicode.GetBytes("BDAut")
        Dim memTok As New IO.MemoryStream
        Dim wrtTok As New IO.BinaryWriter(memTok)
        ' ERROR token, little-endian: number 18456, state 1, class 14, message, server, no
        ' procedure, line 1.
        wrtTok.Write(CByte(&HAA))
        wrtTok.Write(CUShort(4 + 1 + 1 + 2 + bytMsg.Length + 1 + bytSvr.Length + 1 + 4))
        wrtTok.Write(18456)
        wrtTok.Write(CByte(1))
        wrtTok.Write(CByte(14))
        wrtTok.Write(CUShort(bytMsg.Length \ 2))
        wrtTok.Write(bytMsg)
        wrtTok.Write(CByte(bytSvr.Length \ 2))
        wrtTok.Write(bytSvr)
        wrtTok.Write(CByte(0))
        wrtTok.Write(1)
        ' DONE token: status 2 (error), current command 0, row count 0.
        wrtTok.Write(CByte(&HFD))
        wrtTok.Write(CUShort(2))
        wrtTok.Write(CUShort(0))
        wrtTok.Write(CLng(0))
        Return memTok.ToArray()
    End Function

    Private Sub Enviar(ByVal stmCli As IO.Stream, ByVal bytCue As Byte())
        ' One tabular-result packet (type 4), status 1 = end of message.
        Dim intLon As Integer = bytCue.Length + 8
        Dim bytCab As Byte() = {4, 1, CByte(intLon \ 256), CByte(intLon Mod 256), 0, 0, 1, 0}
        stmCli.Write(bytCab, 0, 8)
        stmCli.Write(bytCue, 0, bytCue.Length)
    End Sub

    Private Function Leer(ByVal stmCli As IO.Stream, ByVal intCnt As Integer) As Byte()
        Dim bytDat(intCnt - 1) As Byte
        Dim intPos As Integer = 0
        Do While intPos < intCnt
            Dim intLei As Integer = stmCli.Read(bytDat, intPos, intCnt - intPos)
            If intLei = 0 Then Return Nothing
            intPos += intLei
        Loop
        Return bytDat
    End Function
End Module
