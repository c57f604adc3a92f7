' Replacement for the Custom library: loads the application libraries and their classes.
Public Class Asm
    ' A full path, or the bare name of a library in the program's folder; Nothing when there is none.
    Public Shared Function LoadDLL(ByVal name As String) As Reflection.Assembly
        Try
            If IO.File.Exists(name) Then Return Reflection.Assembly.LoadFrom(name)
            Return Reflection.Assembly.Load(name)
        Catch ex As IO.IOException
            Return Nothing
        End Try
    End Function

    Public Shared Function GetClassIstance(ByVal assembly As Reflection.Assembly, ByVal typeName As String) As Object
        Dim type As Type = assembly.GetType(typeName)
        If type Is Nothing Then Return Nothing
        Return Activator.CreateInstance(type)
    End Function
End Class
