''' <summary>
''' Declares an empty public class that holds no fields, methods or state.
''' </summary>
Public Class GraphicsLock

End Class
