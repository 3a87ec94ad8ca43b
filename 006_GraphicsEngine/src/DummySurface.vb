''' <summary>
''' Surface with no behaviour beyond what its base builds from the properties.
''' </summary>
Public Class DummySurface
    Inherits GraphicsSurface

    Public Sub New(props As GraphicsSurfaceProperties)
        MyBase.New(props)
    End Sub
End Class
