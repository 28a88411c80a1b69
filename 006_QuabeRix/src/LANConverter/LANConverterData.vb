' Declares an empty class with no fields or methods.
Namespace LANConverter
Public Class LANConverterData

End Class
End Namespace
