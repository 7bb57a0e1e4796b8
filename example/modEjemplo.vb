' What a calling program does: Ejemplo.exe key accessMode licenceKey sqlServer
Module modEjemplo
    Sub Main(ByVal args As String())
        Dim objActSsKey As New dllActualizaSsKey.claActSsKey
        Console.WriteLine(objActSsKey.AutSsKey(args(0), args(1), args(2), args(3)))
    End Sub
End Module
