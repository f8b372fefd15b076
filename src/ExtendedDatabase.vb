''' <summary>
''' Subclass of Database that adds no members of its own.
''' </summary>
Public Class ExtendedDatabase
    Inherits Database

End Class
