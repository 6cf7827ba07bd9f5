' Declares an exception that renders itself into an element of a given XML document.
Imports System.Xml
Namespace ErrorHandling

Public Interface IServerException
    Function ToXml(ByVal doc As XmlDocument) As XmlElement
End Interface
End Namespace
