' Exposes a readable and writable site name, which ReglmwithSite implements and uses in its
' SolvoTra calls.
Namespace Encryption
Public Interface ISiteNameHolder
    Property SiteName As String


End Interface
End Namespace
