''' <summary>
''' Checks that AutSsKey, given a licence key file already under the current drive's SierraLics
''' folder, returns "True" and leaves that file's text unchanged without creating a .bak, Bak-folder
''' or WinLic copy.
''' </summary>
Public Class claActSsKeyTests
    <Fact>
    Public Sub AutSsKey_ServidorRechaza_DejaLaLlaveLocal()
        ' The same folder that claActSsKey reads: the drive of the current directory.
        Dim strDirKey As String = Mid(CurDir(), 1, 2) & "\SierraLics\"
        Dim strBak As String = strDirKey & "Bak\SSABC123.key"
        Dim strWinLic As String = Mid(CurDir(), 1, 2) & "\WinLic\SS000000.key"
        IO.Directory.CreateDirectory(strDirKey)
        IO.File.WriteAllText(strDirKey & "SSABC123.key", "LICENCIA LOCAL")
        ' Deleting these first lets the later Exists checks show that AutSsKey itself created
        ' nothing; File.Delete does not throw when a file is absent.
        IO.File.Delete(strBak)
        IO.File.Delete(strWinLic)
        Try
            Dim objActSsKey As New dllActualizaSsKey.claActSsKey
            Assert.Equal("True", objActSsKey.AutSsKey("ABC123XY", "010110", "ABC123", "SVRSQL"))
            Assert.Equal("LICENCIA LOCAL", IO.File.ReadAllText(strDirKey & "SSABC123.key"))
            Assert.False(IO.File.Exists(strDirKey & "SSABC123.bak"))
            Assert.False(IO.File.Exists(strBak))
            Assert.False(IO.File.Exists(strWinLic))
        Finally
            IO.File.Delete(strDirKey & "SSABC123.key")
        End Try
    End Sub
End Class
