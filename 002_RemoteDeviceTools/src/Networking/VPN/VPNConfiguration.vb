' Creates, deletes, checks and selects VPN entries by building wap-provisioningdoc XML for the
' CM_VPNEntries characteristic and passing it to DeviceConfigurationHelper. Creation turns the
' public fields into XML through a string template, while deletion and the existence check build
' their documents with XmlDocument. Selection first runs the existence check, then queries all VPN
' entries, adds an Enabled parm to each one and submits the edited answer. The instance methods
' only forward to shared overloads, and the name-based overloads let callers act on an entry
' without filling a whole configuration.
Imports RemoteDeviceTools.Helper
Imports System.Xml
Imports System.Text
Imports System.Net.Sockets
Imports System.Runtime.InteropServices

Namespace Networking.VPN
    Public Class VPNConnection

    End Class

    ''' <summary>
    ''' Name is the characteristic type that identifies the entry in every document built here.
    ''' Server is written to the Phone parm. DnsAdr is optional and is left out when it is empty.
    ''' </summary>
    Public Class VpnConfiguration
        Public Name As String
        Public Server As String
        Public Username As String
        Public Password As String
        Public Domain As String
        Public DnsAdr As String

        ''' <summary>
        ''' The ampersand is replaced first so the entities added by later replacements are not
        ''' escaped again: with that order "a&lt;b" becomes "a&amp;lt;b", but if the ampersand came
        ''' last the result would be "a&amp;amp;lt;b". A null value returns Nothing, and
        ''' String.Replace with a null new value removes the placeholder, so the attribute ends up
        ''' empty.
        ''' </summary>
        Private Shared Function XmlEscape(ByVal Value As String) As String
            If Value Is Nothing Then Return Nothing
            Return Value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&apos;")
        End Function

        Protected Function GetCreateConnectionXML() As String
            Dim SB As New System.Text.StringBuilder(1000)
            With SB
                .Append("<wap-provisioningdoc>")
                .Append("<characteristic type=""CM_VPNEntries"">")
                ' Each template holds one placeholder, which is replaced with the escaped field,
                ' so quotes in a value cannot end the attribute early.
                .Append("<characteristic type=""MYNAME"">".Replace("MYNAME", XmlEscape(Me.Name)))
                .Append("<parm name=""SrcId"" value=""{436EF144-B4FB-4863-A041-8F905A62C572}"" />")
                .Append("<parm name=""DestId"" value=""{A1182988-0D73-439e-87AD-2A5B369F808B}"" />")
                .Append(vbNewLine)
                .Append("<parm name=""Phone"" value=""MYSERVER"" />".Replace("MYSERVER", XmlEscape(Me.Server)))
                .Append("<parm name=""UserName"" value=""MYUSER"" />".Replace("MYUSER", XmlEscape(Me.Username)))
                .Append("<parm name=""Password"" value=""MYPASSWORD"" />".Replace("MYPASSWORD", XmlEscape(Me.Password)))
                .Append("<parm name=""Domain"" value=""MYDOMAIN"" />".Replace("MYDOMAIN", XmlEscape(Me.Domain)))
                .Append(vbNewLine)
                ' The DNS parm and the SpecificNameServers flag are written only together, and
                ' only when DnsAdr has text.
                If Not IsNothing(Me.DnsAdr) AndAlso Me.DnsAdr <> "" Then
                    .Append("<parm name=""DnsAddr"" value=""MYDNSADR"" />".Replace("MYDNSADR", XmlEscape(Me.DnsAdr)))
                    .Append("<parm name=""SpecificNameServers"" value=""1"" />")
                End If
                .Append(vbNewLine)
                .Append("<parm name=""SwCompression"" value=""1"" />")
                .Append("<parm name=""IpHeaderCompression"" value=""1"" />")
                ' The placeholder is always replaced with the literal 0, so every entry gets the
                ' same Type value.
                .Append("<parm name=""Type"" value=""TYPENR"" />".Replace("TYPENR", "0"))
                .Append("</characteristic>")
                .Append("</characteristic>")
                .Append("</wap-provisioningdoc>")
            End With
            Return SB.ToString

        End Function

        Public Sub CreateConnection()
            VpnConfiguration.CreateConnection(Me)
        End Sub

        Public Sub DeleteConnection()
            VpnConfiguration.DeleteConnection(Me)
        End Sub

        Public Sub SelectConnection()
            VpnConfiguration.SelectConnection(Me)
        End Sub

        Public Shared Sub CreateConnection(ByVal Configuration As VpnConfiguration)
            ' Any failure to apply the document comes from ProcessXML; this method adds no checks
            ' of its own.
            Dim XML As String = Configuration.GetCreateConnectionXML
            DeviceConfigurationHelper.ProcessXML(XML)
        End Sub

        ''' <summary>
        ''' Sends a query holding a nested characteristic named after the entry and reads the
        ''' answer. A nocharacteristic node in its place means the entry is absent.
        ''' </summary>
        Public Shared Function ConfigurationExists(ByVal ConfigurationName As String) As Boolean
            Dim doc As New System.Xml.XmlDocument

            With doc
                Dim docElem As System.Xml.XmlNode
                docElem = .AppendChild(doc.CreateElement("wap-provisioningdoc"))
                Dim charElem As System.Xml.XmlNode
                charElem = docElem.AppendChild(doc.CreateElement("characteristic"))
                charElem.Attributes.Append(doc.CreateAttribute("type")).Value = "CM_VPNEntries"
                Dim charelem2 As System.Xml.XmlNode
                charelem2 = charElem.AppendChild(doc.CreateElement("characteristic"))
                charelem2.Attributes.Append(doc.CreateAttribute("type")).Value = ConfigurationName
            End With

            Dim XML As String = DeviceConfigurationHelper.ProcessQueryXML(doc.OuterXml)
            doc = New System.Xml.XmlDocument
            ' The resolver is cleared so that loading the answer does not fetch external
            ' resources.
            doc.XmlResolver = Nothing
            doc.LoadXml(XML)

            ' This path assumes the answer mirrors the query: root, then CM_VPNEntries, then the
            ' entry node.
            Dim Node As XmlNode = doc.DocumentElement.FirstChild.FirstChild
            ' If the type differs from the requested name, execution reaches the end of the
            ' function and it returns False, the default Boolean.
            If Node.Attributes.GetNamedItem("type").Value = ConfigurationName Then
                If Node.Name = "nocharacteristic" Then
                    Return False
                Else
                    Return True
                End If
            End If
        End Function

        Public Shared Sub DeleteConnection(ByVal Configuration As VpnConfiguration)
            DeleteConnection(Configuration.Name)
        End Sub

        ''' <summary>
        ''' Deletion is requested by placing a nocharacteristic element with the entry name inside
        ''' CM_VPNEntries. No existence check is made first.
        ''' </summary>
        Public Shared Sub DeleteConnection(ByVal ConfigurationName As String)
            Dim doc As New System.Xml.XmlDocument

            With doc
                Dim docElem As System.Xml.XmlNode
                docElem = .AppendChild(doc.CreateElement("wap-provisioningdoc"))
                Dim charElem As System.Xml.XmlNode
                charElem = docElem.AppendChild(doc.CreateElement("characteristic"))
                charElem.Attributes.Append(doc.CreateAttribute("type")).Value = "CM_VPNEntries"
                Dim charelem2 As System.Xml.XmlNode
                charelem2 = charElem.AppendChild(doc.CreateElement("nocharacteristic"))
                charelem2.Attributes.Append(doc.CreateAttribute("type")).Value = ConfigurationName
            End With

            DeviceConfigurationHelper.ProcessXML(doc.OuterXml)

        End Sub

        ''' <summary>
        ''' The existence check runs first, so an unknown name throws ArgumentException before any
        ''' query is sent.
        ''' </summary>
        Public Shared Sub SelectConnection(ByVal ConfigurationName As String)
            If Not ConfigurationExists(ConfigurationName) Then
                Throw New System.ArgumentException("Der auszuwählende Eintrag existiert nicht!")
            End If

            Dim doc As New System.Xml.XmlDocument
            doc.XmlResolver = Nothing
            Dim itemdisable As XmlNode
            itemdisable = doc.CreateElement("parm")
            itemdisable.Attributes.Append(doc.CreateAttribute("name")).Value = "Enabled"
            itemdisable.Attributes.Append(doc.CreateAttribute("value")).Value = "0"

            Dim itemthis As XmlNode
            itemthis = doc.CreateElement("parm")
            itemthis.Attributes.Append(doc.CreateAttribute("name")).Value = "Enabled"
            itemthis.Attributes.Append(doc.CreateAttribute("value")).Value = "1"
            ' The non-recursive query lists every VPN entry without its parms. The answer is then
            ' edited in place and sent back as the set document.
            Dim Query As String = "<wap-provisioningdoc> <characteristic-query type=""CM_VPNEntries"" recursive=""FALSE""/> </wap-provisioningdoc>"
            Dim XML As String = DeviceConfigurationHelper.ProcessQueryXML(Query)

            doc.LoadXml(XML)

            Dim Nodelist As XmlNodeList = doc.DocumentElement.FirstChild.ChildNodes
            For Each Node As XmlNode In Nodelist
                If Node.Attributes.GetNamedItem("type").Value = ConfigurationName Then
                    ' Each node gets its own clone because an XmlNode can have only one parent,
                    ' and appending the same node again would move it out of the previous entry.
                    ' The entry whose type matches gets Enabled 1 and every other entry gets
                    ' Enabled 0.
                    Node.AppendChild(itemthis.Clone)
                Else
                    Node.AppendChild(itemdisable.Clone)
                End If
            Next

            DeviceConfigurationHelper.ProcessXML(doc.OuterXml)
        End Sub

        Public Shared Sub SelectConnection(ByVal Configuration As VpnConfiguration)
            SelectConnection(Configuration.Name)
        End Sub
    End Class

End Namespace
