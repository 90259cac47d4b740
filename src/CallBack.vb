''' <summary>
''' A generic callback fired when error occurred.
''' </summary>
''' <param name="msg">The description of the error.</param>
Public Delegate Sub ErrorCallBack(ByVal msg As String)

''' <summary>
''' A generic callback fire when progress update occurred.
''' </summary>
''' <param name="pct">The percentage completed.</param>
Public Delegate Sub UpdateCallBack(ByVal pct As Integer)

''' <summary>
''' A generic callback fire when the entire patching operation is completed,
''' regardless of error occurrance.
''' </summary>
''' <remarks>If CompleteCallBack is called with last update % != 100,
''' it indicates an error has occurred.</remarks>
Public Delegate Sub CompleteCallBack()
