' Starts both stand-ins on loopback until the process is stopped (Ctrl+C):
'   mono PienSupport.StandIns.exe [pien port, 8401] [ZorgSom port, 8402]
Module Program
    Sub Main(args As String())
        Dim pien As New PienSupportStandIn(If(args.Length > 0, CInt(args(0)), 8401))
        Dim zorgSom As New ZorgSomStandIn(If(args.Length > 1, CInt(args(1)), 8402))
        Console.WriteLine("Pien Support stand-in: " & pien.Address & "/calculation/v1")
        Console.WriteLine("ZorgSom stand-in: " & zorgSom.Address)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
