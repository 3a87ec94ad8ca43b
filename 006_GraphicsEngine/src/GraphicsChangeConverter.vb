''' <summary>
''' Abstract base for converters that take a value and a change and return a resulting object.
''' </summary>
Public MustInherit Class GraphicsChangeConverter
    Public MustOverride Function Convert(ByVal value As Object, ByVal change As Object) As Object
End Class
