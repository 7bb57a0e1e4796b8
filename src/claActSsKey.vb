' Keeps a local license key file in step with a licensing database. AutSsKey stores its arguments
' in fields and calls Instalar_SsKey. Instalar_SsKey calls Leer_strSsFs to fetch the stored value
' for the key, then compares it with the first line of the local .key file. Only when the database
' gives a non-empty value that differs from that line is the file rewritten, with a .bak copy kept
' during the write, and Actualizar_LicenciaSS then spreads the file to other folders. The outcome
' is reported through the shared bolError flag.
Option Strict Off
Option Explicit On
Public Class claActSsKey
    Dim cnnBDAut As New SqlClient.SqlConnection
    Dim strCnnBDAut As String
    Dim dapLic As New SqlClient.SqlDataAdapter
    Dim cmdLic As New SqlClient.SqlCommand
    Dim darLic As SqlClient.SqlDataReader
    Dim strLic As String
    Dim strPswSql = "<SQL_PASSWORD>"
    Dim strPF As String
    Dim strlinea As String
    Dim strClaveLicencia As String
    Dim strSsFs As String
    Dim strSsLoc As String
    Dim strVerSft As String
    Dim strSierraKey As String
    Dim strLicSie As String
    Dim strDirUti As String = "\Utilerias Sierra\Utilerias de Base de Datos SQL\"
    ''' <summary>
    ''' Evaluated once, when the instance is created, so it keeps the drive letter of the current
    ''' directory at that moment; Actualizar_LicenciaSS instead reads CurDir at call time.
    ''' </summary>
    Dim strDirKey As String = Mid(CurDir(), 1, 2) + "\SierraLics\"
    Dim bolError As Boolean
    Dim strFue, strDes As String
    Dim ExisteCarpeta As Boolean
    Dim modAccBD As String
    Dim modClaveLicencia As String
    Dim modNomSvrSql As String
    Dim strLicSie2 As String

    ''' <summary>
    ''' Returns bolError, which Option Strict Off turns into the text "True" or "False"; it is
    ''' "False" only when Leer_strSsFs read a matching row.
    ''' </summary>
    Public Function AutSsKey(ByVal strCveKey As String, ByVal strAccBD As String, ByVal strCveLic As String, ByVal strNomSvrSql As String) As String
        strSierraKey = strCveKey
        modAccBD = strAccBD
        modClaveLicencia = strCveLic
        modNomSvrSql = strNomSvrSql

        Try
            ' Uses the first six characters of the key, so "ABC123XYZ" gives "SSABC123.key"; a
            ' shorter key gives a shorter name.
            strLicSie = "SS" + Mid(strSierraKey, 1, 6) + ".key"
        Catch ex As Exception
            strLicSie = ""
        End Try
        ' Drops the ".key" extension when the key has at least six characters, so "SSABC123.key"
        ' becomes "SSABC123", the base for the .key/.bak pair.
        strLicSie2 = Mid(strLicSie, 1, 8)

        'OBTIENE EL PROGRAM FILES DEPENDIENDO DEL TIPO DE SISTEMA OPERATIVO
        strPF = Environment.GetEnvironmentVariable("processor_architecture")
        If strPF = "AMD64" Then
            strPF = Environment.GetEnvironmentVariable("programfiles(x86)")
        Else
            strPF = Environment.GetEnvironmentVariable("programfiles")
        End If

        Instalar_SsKey()
        Return bolError
    End Function

    Private Sub Instalar_SsKey()
        strPF = Environment.GetEnvironmentVariable("processor_architecture")
        If strPF = "AMD64" Then
            strPF = Environment.GetEnvironmentVariable("programfiles(x86)")
        Else
            strPF = Environment.GetEnvironmentVariable("programfiles")
        End If
        strPswSql = "<SQL_PASSWORD>"
        strCnnBDAut = "Data Source=bdaut-host.example,1433;User ID=sa;Password=" & strPswSql & ";" & _
               "Initial Catalog=" & "BDAut"
        Leer_strSsFs()
        Try
            ' A missing file makes both FileOpen and LineInput throw, leaving strSsLoc empty, so
            ' any non-empty database value then counts as a change.
            FileOpen(1, strDirKey + strLicSie, OpenMode.Input)
        Catch ex As Exception
            strSsLoc = ""
        End Try
        Try
            strSsLoc = LineInput(1)
        Catch ex As Exception
            strSsLoc = ""
        End Try
        FileClose(1)
        ' An empty database value, whether from no row, a failure or a blank column, never
        ' overwrites the local file.
        If strSsFs <> "" Then
            If Not strSsLoc = strSsFs Then
                strFue = strDirKey & strLicSie2 & ".key"
                strDes = strDirKey & strLicSie2 & ".bak"
                ' Order matters: remove the old backup, back up the current file, delete it, write
                ' the new value, restore from the backup if the write left no file, then drop the
                ' backup.
                Try
                    Kill(strDes)
                Catch ex As Exception
                End Try
                Try
                    FileCopy(strFue, strDes)
                Catch ex As Exception
                End Try
                Try
                    Kill(strFue)
                Catch ex As Exception
                End Try

                FileOpen(1, strFue, OpenMode.Output)
                Try
                    Print(1, strSsFs)
                Catch ex As Exception
                End Try
                FileClose(1)
                If Not System.IO.File.Exists(strFue) Then
                    Try
                        FileCopy(strDes, strFue)
                    Catch ex As Exception
                    End Try
                End If
                Try
                    Kill(strDes)
                Catch ex As Exception
                End Try
                Actualizar_LicenciaSS()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets bolError to True first and clears it only once a row is read, so connection or query
    ''' failures, which the empty Catch swallows, surface as an error.
    ''' </summary>
    Private Sub Leer_strSsFs()
        bolError = True
        strSsFs = ""
        Try
            cnnBDAut.ConnectionString = strCnnBDAut
            cnnBDAut.Open()
            Dim strCve As String = strSierraKey.Trim
            Dim objCve As Object = strCve
            ' A blank key is sent as DBNull, so the query compares the column with NULL instead of
            ' an empty string.
            If strCve = "" Then objCve = DBNull.Value
            strLic = "SELECT * FROM AutLic2 WHERE AutLic2_Cve = @Cve"
            cmdLic = New SqlClient.SqlCommand(strLic, cnnBDAut)
            cmdLic.Parameters.AddWithValue("@Cve", objCve)
            dapLic.SelectCommand = New SqlClient.SqlCommand(strLic, cnnBDAut)
            dapLic.SelectCommand.Parameters.AddWithValue("@Cve", objCve)
            darLic = cmdLic.ExecuteReader
            If darLic.HasRows Then
                If darLic.Read Then
                    Try
                        ' Reads the second column of the first matching row; a NULL there throws
                        ' and is treated as an empty value.
                        strSsFs = darLic.GetString(1).Trim
                    Catch ex As Exception
                        strSsFs = ""
                    End Try
                    bolError = False
                End If
            End If
        Catch ex As Exception
        Finally
            cmdLic.Dispose()
            dapLic.Dispose()
            cnnBDAut.Close()
            cnnBDAut.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Builds its file names from the license key argument rather than from the first key, so it
    ''' may copy a different .key file than the one just rewritten.
    ''' </summary>
    Private Sub Actualizar_LicenciaSS()
        'COPIA EL ARCHIVO
        Dim strDesCpy As String
        Dim strDesCrpt As String
        Dim strFueCpy As String
        ' All three branches build the same paths: the source file, its copy under Bak, and the
        ' Bak folder itself.
        Select Case modAccBD
            Case "010010", "011010"
                strFueCpy = Mid(CurDir(), 1, 2) & "\SierraLics\" & "SS" & modClaveLicencia & ".key"
                strDesCpy = Mid(CurDir(), 1, 2) & "\SierraLics\Bak\" & "SS" & modClaveLicencia & ".key"
                strDesCrpt = Mid(CurDir(), 1, 2) & "\SierraLics\Bak"
            Case "010110"
                strFueCpy = Mid(CurDir(), 1, 2) & "\SierraLics\" & "SS" & modClaveLicencia & ".key"
                strDesCpy = Mid(CurDir(), 1, 2) & "\SierraLics\Bak\" & "SS" & modClaveLicencia & ".key"
                strDesCrpt = Mid(CurDir(), 1, 2) & "\SierraLics\Bak"
            Case Else
                strFueCpy = Mid(CurDir(), 1, 2) & "\SierraLics\" & "SS" & modClaveLicencia & ".key"
                strDesCpy = Mid(CurDir(), 1, 2) & "\SierraLics\Bak\" & "SS" & modClaveLicencia & ".key"
                strDesCrpt = Mid(CurDir(), 1, 2) & "\SierraLics\Bak"
        End Select
        ExisteCarpeta = System.IO.Directory.Exists(strDesCrpt)
        If Not ExisteCarpeta Then
            Try
                MkDir(strDesCrpt)
            Catch ex As Exception
            End Try
        End If
        Try
            FileCopy(strFueCpy, strDesCpy)
        Catch ex As Exception
        End Try

        'MANDA LICENCIA AL SERVIDOR SEGUN EL ACCESO A BD
        Select Case modAccBD
            Case "010010", "011010"
            ' Only mode "010110" also pushes the file to the SQL server's share; "010010" and
            ' "011010" skip that.
            Case "010110"
                Try
                    strFue = Mid(CurDir(), 1, 2) & "\SierraLics\" & "SS" & modClaveLicencia & ".key"
                    strDes = "\\" & modNomSvrSql & "\c\SierraLics\" & "SS" & modClaveLicencia & ".key"
                    FileCopy(strFue, strDes)
                Catch ex As Exception
                End Try
        End Select
        ' Every mode ends by copying the file to the fixed name SS000000.key under WinLic; each
        ' copy's errors are ignored.
        Try
            strFue = Mid(CurDir(), 1, 2) & "\SierraLics\" & "SS" & modClaveLicencia & ".key"
            strDes = Mid(CurDir(), 1, 2) & "\WinLic\" & "SS000000.key"
            FileCopy(strFue, strDes)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Blank or whitespace input gives the literal NULL; otherwise single quotes are doubled and
    ''' the value is trimmed and quoted, so " O'Neil " becomes 'O''Neil'.
    ''' </summary>
    Private Function PreparaStr(ByVal strValor As String) As String
        If strValor.Trim = "" Then
            PreparaStr = "NULL"
        Else
            strValor = Replace(strValor, "'", "''")
            PreparaStr = "'" & strValor.Trim & "'"
        End If
    End Function
End Class
