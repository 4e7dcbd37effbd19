' Stand-in for the wsws SOAP web service that WebStatus calls through galrenor.wsws (SOAP 1.1,
' document/literal wrapped, namespace http://tempuri.org/wsws/wsws). It serves
' http://localhost:4459/wsws.asmx with HttpListener and answers from wsws.xml beside it:
' GetToken gives a listed code's ID, else 0; GetVersionContainer gives the queries listed for
' a version, or nothing for an unlisted code; Synchronize checks the code and each result's
' hash, then stores each result as <EntityName>.xml and .xsd in the folder on the command line.
' Usage: mono wsws.exe <upload folder>
Imports System.IO
Imports System.Net
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

Module Program

    Private Const SOAP_NS As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const WSWS_NS As String = "http://tempuri.org/wsws/wsws"
    Private ReadOnly m_oData As New XmlDocument
    Private m_oNs As XmlNamespaceManager
    Private m_sUploadFolder As String

    Sub Main(ByVal args() As String)
        m_sUploadFolder = args(0)
        Directory.CreateDirectory(m_sUploadFolder)
        m_oData.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "wsws.xml"))
        m_oNs = New XmlNamespaceManager(New NameTable)
        m_oNs.AddNamespace("s", SOAP_NS)
        m_oNs.AddNamespace("w", WSWS_NS)

        Dim oListener As New HttpListener
        oListener.Prefixes.Add("http://localhost:4459/")
        oListener.Start()
        Console.WriteLine("wsws listening on http://localhost:4459/wsws.asmx")

        While True
            Dim oContext As HttpListenerContext = oListener.GetContext()
            Dim sBody As String
            Try
                sBody = Answer(oContext.Request.InputStream)
            Catch ex As Exception
                ' Any failure, an unknown method included, goes back as a SOAP fault.
                oContext.Response.StatusCode = 500
                sBody = "<soap:Fault><faultcode>soap:Client</faultcode>" & Element("faultstring", ex.Message) & "</soap:Fault>"
            End Try
            Dim aBytes() As Byte = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?>" & _
                "<soap:Envelope xmlns:soap=""" & SOAP_NS & """><soap:Body>" & sBody & "</soap:Body></soap:Envelope>")
            oContext.Response.ContentType = "text/xml; charset=utf-8"
            oContext.Response.OutputStream.Write(aBytes, 0, aBytes.Length)
            oContext.Response.Close()
        End While
    End Sub

    Private Function Answer(ByVal oRequest As Stream) As String
        Dim oDoc As New XmlDocument
        oDoc.Load(oRequest)
        Dim oCall As XmlNode = oDoc.SelectSingleNode("/s:Envelope/s:Body/w:*", m_oNs)
        Dim sMethod As String = ""
        If oCall IsNot Nothing Then sMethod = oCall.LocalName

        Select Case sMethod
            Case "GetToken"
                Return Wrap(sMethod, Element("GetTokenResult", ClientID(Text(oCall, "w:sAuthorizationCode")).ToString))
            Case "GetVersionContainer"
                Return Wrap(sMethod, VersionContainer(Text(oCall, "w:cdVersion"), Text(oCall, "w:authCode")))
            Case "Synchronize"
                Synchronize(oCall.SelectSingleNode("w:clientDataContainer", m_oNs))
                Return Wrap(sMethod, "")
        End Select
        Throw New ApplicationException("Unknown method: '" & sMethod & "'")
    End Function

    ''' <summary>
    ''' The ID that the data file lists for the code, or 0 for a code it does not list.
    ''' </summary>
    Private Function ClientID(ByVal sAuthCode As String) As Integer
        For Each oClient As XmlElement In m_oData.SelectNodes("/wsws/Client")
            If oClient.GetAttribute("AuthCode") = sAuthCode Then Return CInt(oClient.GetAttribute("ID"))
        Next
        Return 0
    End Function

    ''' <summary>
    ''' The queries listed for the version; no element at all (Nothing to the client) for an
    ''' unlisted code or version.
    ''' </summary>
    Private Function VersionContainer(ByVal sVersion As String, ByVal sAuthCode As String) As String
        If ClientID(sAuthCode) = 0 Then Return ""
        For Each oVersion As XmlElement In m_oData.SelectNodes("/wsws/Version")
            If oVersion.GetAttribute("Number") = sVersion Then
                Dim sQueries As String = ""
                For Each oQuery As XmlElement In oVersion.SelectNodes("Query")
                    sQueries &= "<QueryContainer>" & Element("EntityName", oQuery.GetAttribute("EntityName")) & _
                        Element("ClientKeyField", oQuery.GetAttribute("ClientKeyField")) & Element("Query", oQuery.InnerText) & "</QueryContainer>"
                Next
                Return "<GetVersionContainerResult><Queries>" & sQueries & "</Queries>" & Element("VersionNumber", sVersion) & "</GetVersionContainerResult>"
            End If
        Next
        Return ""
    End Function

    Private Sub Synchronize(ByVal oContainer As XmlNode)
        Dim sAuthCode As String = Text(oContainer, "w:AuthCode")
        If ClientID(sAuthCode) = 0 Then Throw New ApplicationException("Unknown AuthCode: '" & sAuthCode & "'")
        Dim oResults As XmlNodeList = oContainer.SelectNodes("w:ClientData/w:ClientQueryResult", m_oNs)
        For Each oResult As XmlNode In oResults
            If Hash(sAuthCode, Text(oResult, "w:EntityName"), Text(oResult, "w:ClientData")) <> Text(oResult, "w:Hash") Then
                Throw New ApplicationException("Wrong hash for " & Text(oResult, "w:EntityName"))
            End If
        Next
        For Each oResult As XmlNode In oResults
            Dim sFile As String = Path.Combine(m_sUploadFolder, Text(oResult, "w:EntityName"))
            File.WriteAllText(sFile & ".xml", Text(oResult, "w:ClientData"))
            File.WriteAllText(sFile & ".xsd", Text(oResult, "w:Schema"))
        Next
    End Sub

    ''' <summary>
    ''' MD5 over the UTF-16 bytes of code, salt, entity and the data without line breaks, tabs
    ''' and spaces, in lower-case hex: the hash the client sends with each result.
    ''' </summary>
    Private Function Hash(ByVal sAuthCode As String, ByVal sEntityName As String, ByVal sClientData As String) As String
        Dim sMaterial As String = sAuthCode & "YOUR_HASH_SALT" & sEntityName & _
            sClientData.Replace(vbLf, "").Replace(vbTab, "").Replace(vbCr, "").Replace(" ", "")
        Dim sHex As New StringBuilder
        For Each bValue As Byte In MD5.Create().ComputeHash(Encoding.Unicode.GetBytes(sMaterial))
            sHex.Append(bValue.ToString("x2"))
        Next
        Return sHex.ToString
    End Function

    Private Function Text(ByVal oNode As XmlNode, ByVal sPath As String) As String
        Dim oFound As XmlNode = oNode.SelectSingleNode(sPath, m_oNs)
        If oFound Is Nothing Then Return ""
        Return oFound.InnerText
    End Function

    Private Function Element(ByVal sName As String, ByVal sValue As String) As String
        Return "<" & sName & ">" & SecurityElement.Escape(sValue) & "</" & sName & ">"
    End Function

    Private Function Wrap(ByVal sMethod As String, ByVal sResult As String) As String
        Return "<" & sMethod & "Response xmlns=""" & WSWS_NS & """>" & sResult & "</" & sMethod & "Response>"
    End Function

End Module
