''' <summary>
''' A server of the tests' own on loopback, for answers the ZorgSom stand-in never gives: each
''' request gets the given function's answer, /ws is taken as a websocket, and Send pushes a text
''' message to it.
''' </summary>
Friend Class ScriptedServer
    Inherits StandInServer

    Private ReadOnly _answer As Func(Of StandInRequest, StandInResponse)

    Public Sub New(answer As Func(Of StandInRequest, StandInResponse))
        MyBase.New(0)
        _answer = answer
    End Sub

    Protected Overrides Function Answer(request As StandInRequest) As StandInResponse
        Return If(request.Path = "/ws", New StandInResponse(101, "", ""), _answer(request))
    End Function

    Public Sub Send(text As String)
        Push(text)
    End Sub
End Class
