Imports System.Runtime.Serialization
<Serializable()> Public Class ExceptionSysteme
    Inherits Exception
    Public Sub New(ByVal pMessage As String)
        MyBase.New(pMessage)
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Prints "System", a line break and the message only, leaving out the type name, stack trace
    ''' and any inner exception.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Concat("System", ControlChars.CrLf, MyBase.Message)
    End Function
End Class
