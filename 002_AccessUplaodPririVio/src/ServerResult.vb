''' <summary>
''' Response shapes: an array of per-item results, or a single result, each with InfoID, code and
''' message.
''' </summary>
Public Class ServerResult
    Public Result As ResultDetial()

End Class

Public Class ServerResultErr
    Public Result As ResultDetial

End Class


Public Class ResultDetial

    Public InfoID As String
    Public ReturnCode As String
    Public ReturnMsg As String
End Class
