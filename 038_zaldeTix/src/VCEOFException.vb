''' <summary>
''' Represents that an End of File exception has occured.  This is not an error, infact it's base class 
''' VCException is an error.  This exception was created because sometimes, you want to call 
''' GetNextFrame() and read all data from a source.  Instead of using GetNextFrame's output parameter
''' you may want to just catch an exception and breathe a sigh of relief when all the data was read.
''' </summary>
Public Class VCEOFException
    Inherits VCException


    ''' <summary>
    ''' The message is always "EOF". Since this type derives from VCException, catch it before
    ''' VCException.
    ''' </summary>
    Public Sub New()
        MyBase.New("EOF")
    End Sub

End Class
