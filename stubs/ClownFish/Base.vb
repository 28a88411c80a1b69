' Stand-in for ClownFish (a third-party ORM that no registry serves): ClownFish.Base holds how
' column values reach model objects.
Namespace Base

    Public NotInheritable Class ModelFiller

        ''' <summary>Sets the public property or field named sName (any case) of o, if there is one.</summary>
        Public Shared Sub SetMember(ByVal o As Object, ByVal sName As String, ByVal value As Object)
            Const flags As BindingFlags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase
            Dim p As PropertyInfo = o.GetType().GetProperty(sName, flags)
            If p IsNot Nothing AndAlso p.CanWrite Then
                p.SetValue(o, ConvertTo(value, p.PropertyType), Nothing)
                Return
            End If
            Dim f As FieldInfo = o.GetType().GetField(sName, flags)
            If f IsNot Nothing Then f.SetValue(o, ConvertTo(value, f.FieldType))
        End Sub

        ''' <summary>value as type t: NULL gives Nothing, other values go through Convert.ChangeType.</summary>
        Public Shared Function ConvertTo(ByVal value As Object, ByVal t As Type) As Object
            If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing
            If t.IsInstanceOfType(value) Then Return value
            Dim u As Type = If(Nullable.GetUnderlyingType(t), t)
            If u.IsEnum Then Return [Enum].ToObject(u, value)
            Return Convert.ChangeType(value, u, Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
