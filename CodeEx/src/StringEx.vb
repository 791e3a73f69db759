''' <summary>
''' Declares a public class StringEx that has no members.
''' </summary>
Public Class StringEx

End Class
