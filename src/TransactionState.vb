''' <summary>
''' Carries one label request through LabelRequestHandler: the request text, the reply and
''' the first error met on the way.
''' </summary>
Friend Class TransactionState
    Friend SB As New System.Text.StringBuilder
    Friend IsError As Boolean = False
    Friend TransactionErrorMessage As String = ""
    Friend XMLResponse As New XmlDocument
End Class
