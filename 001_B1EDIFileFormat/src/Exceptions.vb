Imports System.Runtime.Serialization.Formatters.Soap
Imports System.IO
Module Exceptions
    ''' <summary>
    ''' Serializes the exception to SOAP XML in memory and decodes it as UTF-8 text. GetBuffer can
    ''' be longer than the written data, so only Length bytes are decoded.
    ''' </summary>
    Public Function SerialiseException(ByVal ex As Exception) As String
        Dim ms As MemoryStream = New MemoryStream()
        Dim sf = New SoapFormatter()
        sf.Serialize(ms, ex)
        Return System.Text.Encoding.UTF8.GetString(ms.GetBuffer(), 0, CInt(ms.Length))
    End Function
    ''' <summary>
    ''' Reverses SerialiseException by encoding the text back to UTF-8 bytes and deserializing them.
    ''' The CType cast throws if the rebuilt object is not an Exception.
    ''' </summary>
    Public Function GetSerialisedException(ByVal sXML As String) As Exception
        Dim an_Exception As Exception
        Dim bytes As Byte()
        Dim sf As SoapFormatter
        Dim ms As MemoryStream
        sf = New SoapFormatter()
        bytes = New Byte(System.Text.Encoding.UTF8.GetByteCount(sXML) - 1) {}
        System.Text.Encoding.UTF8.GetBytes(sXML, 0, sXML.Length, bytes, 0)
        ms = New MemoryStream(bytes)
        sf.TypeFormat = System.Runtime.Serialization.Formatters.FormatterTypeStyle.XsdString
        an_Exception = CType(sf.Deserialize(ms), Exception)
        Return (an_Exception)

    End Function
End Module
