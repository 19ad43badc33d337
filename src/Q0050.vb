' Declares another form class with no members beyond its FormExt base.
Imports boUIExt
Public Class Q0050
    Inherits FormExt
End Class
