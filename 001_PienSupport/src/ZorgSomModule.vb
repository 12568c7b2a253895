Friend Module ZorgSomModule

    ''' <summary>
    ''' There is one callback for the whole process, and each call to StartBerekening replaces the
    ''' previous one.
    ''' </summary>
    Private _updateStatus As Action(Of String)

    Public Sub StartBerekening(updateStatus As Action(Of String))
        ' Set the status update function
        _updateStatus = updateStatus

        _updateStatus?.Invoke("De berekening in ZorgSom starten...")
    End Sub

    ''' <summary>
    ''' Does nothing until StartBerekening has set a callback, and also does nothing if
    ''' StartBerekening was given Nothing.
    ''' </summary>
    Public Sub UpdateStatusText(text As String)
        ' Use the status update function to update the status text
        _updateStatus?.Invoke(text)
    End Sub
End Module
