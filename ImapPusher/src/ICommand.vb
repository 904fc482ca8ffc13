''' <summary>
''' Contract ImapClient drives: Send once, then feed reply lines until IsCompleted.
''' </summary>
Public Interface ICommand
    Function Process(ByVal pLine As String) As Boolean
    ReadOnly Property IsCompleted() As Boolean
    Sub Send()
End Interface
