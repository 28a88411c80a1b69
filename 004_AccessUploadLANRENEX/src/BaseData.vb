''' <summary>
''' Defines a sortable orders/value pair and two server reply shapes that share result, message and
''' detail fields, one carrying a list of pairs and the other a plain string.
''' </summary>
Public Class BaseData
    Implements IComparable(Of BaseData)
    Public orders As String
    Public value As String
    Public Function CompareTo(other As BaseData) As Integer Implements IComparable(Of BaseData).CompareTo
        If String.IsNullOrEmpty(Me.value) AndAlso String.IsNullOrEmpty(other.value) Then Return 0

        ' Null or empty values sort first, so the values "b", "", "a" sort as "", "a", "b".
        If String.IsNullOrEmpty(Me.value) Then Return -1
        If String.IsNullOrEmpty(other.value) Then Return 1
        Return Me.value.CompareTo(other.value)
    End Function
End Class
Public Class ServerResult_BaseData
    Public result As String
    Public message As String
    Public detail_message As String
    Public result_data As List(Of BaseData)
End Class

Public Class ServerResult
    Public result As String
    Public message As String
    Public detail_message As String
    Public result_data As String
End Class
