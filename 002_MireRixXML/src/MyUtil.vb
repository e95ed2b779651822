Imports System.Xml

''' <summary>
''' GarveTix.myUtil (GetExceptionMessage and the rest) plus what the XML side needs.
''' </summary>
Public Class MyUtil
    Inherits GarveTix.myUtil

    ''' <summary>The document as text, declaration included and without a byte-order mark.</summary>
    Public Shared Function XMLDocument2String(ByVal toXML As XmlDocument) As String
        Return toXML.OuterXml
    End Function
End Class
