Namespace DelFuncs
''' <summary>The type of IFormWithEXHandler.FailRunner; no member of it is called.</summary>
Public Class FailDelRunner
End Class
End Namespace
