' Stand-in for ClownFish's BuildManager and Profiler (a third-party ORM that no registry serves).
' The original compiled fast loaders for model types; here DbHelper fills models by reflection, so
' compiling has nothing to do.
Public Class BuildManager

    ''' <summary>Commands run so far that would have asked for a compile (none: reflection needs none).</summary>
    Public Shared ReadOnly Property RequestCount As Integer
        Get
            Return 0
        End Get
    End Property

    ''' <summary>The public classes of the program's loaded assemblies (outside the GAC) that match filter.</summary>
    Public Shared Function FindModelTypesFromCurrentApplication(ByVal filter As Func(Of Type, Boolean)) As Type()
        Return ProgramTypes().Where(Function(t) t.IsPublic AndAlso t.IsClass AndAlso filter(t)).ToArray()
    End Function

    ''' <summary>The types of the loaded assemblies outside the GAC, the entry assembly's first; types that can't load are left out.</summary>
    Friend Shared Function ProgramTypes() As IEnumerable(Of Type)
        Dim entry As Assembly = Assembly.GetEntryAssembly()
        Dim lst As New List(Of Type)
        For Each a As Assembly In AppDomain.CurrentDomain.GetAssemblies().
                Where(Function(x) Not x.GlobalAssemblyCache AndAlso Not x.IsDynamic).
                OrderBy(Function(x) If(x Is entry, 0, 1))
            Try
                lst.AddRange(a.GetTypes())
            Catch ex As ReflectionTypeLoadException
                lst.AddRange(ex.Types.Where(Function(t) t IsNot Nothing))
            Catch ex As Exception
            End Try
        Next
        Return lst
    End Function

    Public Shared Sub CompileModelTypesSync(ByVal types() As Type, ByVal throwOnFailure As Boolean)
    End Sub

    Public Shared Sub StartAutoCompile(ByVal condition As Func(Of Boolean))
    End Sub

End Class

Public Class Profiler

    ''' <summary>The original attached a profiler when one was installed; none is here.</summary>
    Public Shared Sub TryStartClownFishProfiler()
    End Sub

End Class
