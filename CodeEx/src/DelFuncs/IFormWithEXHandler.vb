' Declares what a form must expose so that exception failures can be reported through it: the form
' itself, a Handlefail method that takes a preamble text with the exception, and a FailDelRunner.
Imports CodeEx.DelFuncs
Namespace DelFuncs
Public Interface IFormWithEXHandler
    ReadOnly Property Form As Form
    Sub Handlefail(preamble As String, ex As Exception)
    ReadOnly Property FailRunner As FailDelRunner
End Interface
End Namespace
