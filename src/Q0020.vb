' Declares a form class that adds no members to its FormExt base.
Imports boUIExt
Public Class Q0020
    Inherits FormExt
End Class
