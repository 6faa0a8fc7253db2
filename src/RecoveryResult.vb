Option Explicit On
Option Strict On

''' <summary>
''' Holds two in-memory XML documents: a page set whose pageset root gets page elements with records
''' appended beneath them, and a user list whose users root holds user elements carrying the user
''' name as their text.
''' </summary>
Public Class RecoveryResult
    Public xmlPgSet As New Xml.XmlDocument
    Public xmlWCValidUsers As New Xml.XmlDocument
    Public wcPgAnalysis() As wcPageAnalysis

    ''' <summary>
    ''' Creates both root elements up front; addNewPage appends to xmlPgSet.FirstChild and addUser
    ''' selects /users, so both rely on these roots existing before any other call.
    ''' </summary>
    Public Sub New()
        Dim nodeRoot As Xml.XmlElement
        Dim nodeUsers As Xml.XmlElement

        nodeRoot = xmlPgSet.CreateElement("pageset")
        xmlPgSet.AppendChild(nodeRoot)
        nodeUsers = xmlWCValidUsers.CreateElement("users")
        xmlWCValidUsers.AppendChild(nodeUsers)
    End Sub

    ''' <summary>
    ''' Builds a page element with pg_nbr, table_name and user_name attributes and appends it under
    ''' pageset; nothing rejects a repeated number, so two calls with 42 leave two pages, and
    ''' getPage and addRecord then only ever reach the first in document order.
    ''' </summary>
    Public Function addNewPage(pg_nbr As Long, table_name As String, usr_name As String) As Xml.XmlElement
        Dim nodePg As Xml.XmlElement
        Dim nodeAttr_pg_nbr As Xml.XmlAttribute
        Dim nodeAttr_table_name As Xml.XmlAttribute
        Dim nodeAttr_usr_name As Xml.XmlAttribute

        nodePg = xmlPgSet.CreateElement("page")
        nodeAttr_pg_nbr = xmlPgSet.CreateAttribute("pg_nbr")
        ' CStr writes the Long as plain digits, e.g. 42 gives "42", which is what the unquoted
        ' numeric predicate in getPage and addRecord compares against.
        nodeAttr_pg_nbr.Value = CStr(pg_nbr)
        nodePg.Attributes.Append(nodeAttr_pg_nbr)
        nodeAttr_table_name = xmlPgSet.CreateAttribute("table_name")
        nodeAttr_table_name.Value = table_name
        nodePg.Attributes.Append(nodeAttr_table_name)
        nodeAttr_usr_name = xmlPgSet.CreateAttribute("user_name")
        nodeAttr_usr_name.Value = usr_name
        nodePg.Attributes.Append(nodeAttr_usr_name)

        xmlPgSet.FirstChild.AppendChild(nodePg)
        Return nodePg
    End Function

    Public Function getPage(pg_nbr As Long) As Xml.XmlElement
       Try
            Return CType(xmlPgSet.SelectSingleNode("/pageset/page[@pg_nbr=" & CStr(pg_nbr) & "]"), Xml.XmlElement)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks every user element in order and compares its whole inner text, the name stored by
    ''' addUser, with usr_name for exact equality; the first match wins, and no match or an
    ''' exception yields Nothing.
    ''' </summary>
    Public Function getUser(usr_name As String) As Xml.XmlElement
        Try
            Dim nodeUsers As Xml.XmlNodeList = xmlWCValidUsers.SelectNodes("/users/user")
            For i As Integer = 0 To nodeUsers.Count - 1
                If nodeUsers(i).InnerText = usr_name Then
                    Return CType(nodeUsers(i), Xml.XmlElement)
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Any exception while building or appending yields Nothing; duplicate names are accepted, and
    ''' getUser will return the earliest one.
    ''' </summary>
    Public Function addUser(usr_name As String, possible_contacts As String, chain_entry As Integer, nick_name As String, record_count As Integer) As Xml.XmlElement
        Try
            Dim nodeUser As Xml.XmlElement

            nodeUser = xmlWCValidUsers.CreateElement("user")
            Dim nodeAttr_possible_contacts As Xml.XmlAttribute
            Dim nodeAttr_chain_entry As Xml.XmlAttribute
            Dim nodeAttr_nick_name As Xml.XmlAttribute
            Dim nodeAttr_record_count As Xml.XmlAttribute

            nodeAttr_possible_contacts = xmlWCValidUsers.CreateAttribute("possible_contacts")
            nodeAttr_possible_contacts.Value = possible_contacts
            nodeUser.Attributes.Append(nodeAttr_possible_contacts)

            nodeAttr_chain_entry = xmlWCValidUsers.CreateAttribute("chain_entry")
            nodeAttr_chain_entry.Value = CStr(chain_entry)
            nodeUser.Attributes.Append(nodeAttr_chain_entry)

            nodeAttr_nick_name = xmlWCValidUsers.CreateAttribute("nick_name")
            nodeAttr_nick_name.Value = nick_name
            nodeUser.Attributes.Append(nodeAttr_nick_name)

            nodeAttr_record_count = xmlWCValidUsers.CreateAttribute("record_count")
            nodeAttr_record_count.Value = CStr(record_count)
            nodeUser.Attributes.Append(nodeAttr_record_count)

            Dim nodeUsers As Xml.XmlElement = CType(xmlWCValidUsers.SelectSingleNode("/users"), Xml.XmlElement)
            ' The name goes in as a text child rather than an attribute, which is what getUser's
            ' InnerText comparison depends on.
            nodeUser.AppendChild(xmlWCValidUsers.CreateTextNode(usr_name))

            nodeUsers.AppendChild(nodeUser)
            ' The value handed back is the users root element, not the new user element.
            Return nodeUsers


        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' ImportNode deep-copies the record's XML into xmlPgSet, because a node from another document
    ''' cannot be appended directly; the page must already exist via addNewPage, otherwise nodePg is
    ''' Nothing, AppendChild throws, and the catch returns Nothing instead of the page element.
    ''' </summary>
    Public Function addRecord(pg_nbr As Long, record As clsRecord) As Xml.XmlElement
        Try
            Dim nodeRecord As Xml.XmlElement = CType(xmlPgSet.ImportNode(record.toXml, True), Xml.XmlElement)
            Dim nodePg As Xml.XmlElement = CType(xmlPgSet.SelectSingleNode("/pageset/page[@pg_nbr=" & CStr(pg_nbr) & "]"), Xml.XmlElement)
            nodePg.AppendChild(nodeRecord)

            Return nodePg
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
