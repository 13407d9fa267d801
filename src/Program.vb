''' <summary>
''' Starts the add-on by handing its assembly to StandIn.Host.Run.
''' </summary>
Public Module Program
    Public Sub Main()
        StandIn.Host.Run(GetType(Program).Assembly)
    End Sub
End Module
