' Builds display strings for envelopes from a list of contact JSON tokens. GetContactTypeName uses
' the name of the addon found for the contact type ID, and falls back to MergeContactTypes only
' when no addon is returned. MergeContactNames formats each contact's full name and splits the
' comma-separated result into two strings. The second string holds the names the first did not
' take.
Imports Newtonsoft.Json.Linq

Public Class ContactEnvelopeNameHelper


    Public Shared Function GetContactTypeName(contactTypeID As Integer, jtContacts As List(Of JToken)) As String
        Dim contactTypeAddon As IContactTypeAddon = ContactTypeAddonFactory.GetContactTypeAddon(contactTypeID)
        If contactTypeAddon IsNot Nothing Then
            Return contactTypeAddon.Name
        End If
        Return MergeContactTypes(jtContacts)
    End Function

    Public Shared Function MergeContactTypes(jtContacts As List(Of JToken)) As String
        Dim separator As String = ", "
        Dim contactTypeList = jtContacts.Select(Function(c As JToken) As JToken
                                                    If c("ContactType") IsNot Nothing Then
                                                        ' A ContactType with no Name yields Nothing, which
                                                        ' String.Join writes as an empty entry.
                                                        Return c("ContactType")("Name")
                                                    Else
                                                        ' Contacts without a ContactType add the literal
                                                        ' "None", so a mix gives, for example, "Owner,
                                                        ' None".
                                                        Return CType("None", JToken)
                                                    End If
                                                End Function)
        Dim combinedContactTypes As String = String.Join(separator, contactTypeList.Distinct())
        Return combinedContactTypes
    End Function

    Public Shared Function MergeContactNames(jtContacts As List(Of JToken)) As (String, String)
        ' Every name except the last gets a trailing comma, so for three contacts the joined text
        ' reads "A, B, C".
        Dim allNamesEnumerable = jtContacts.Select(Function(jtContact, index) FullNameFormatter.Default(CStr(jtContact("FirstName")), CStr(jtContact("LastName"))) &
                   If(jtContacts.Count - 1 = index, "", ","))
        Dim totalNamesLength = allNamesEnumerable.Sum(Function(c) c.Length)
        Dim firstPartNamesList = allNamesEnumerable.JoinableValues(1, 40).ToList()
        Dim firstPartNames As String = String.Empty
        Dim secondPartNames As String = String.Empty
        Dim firstPartNamesCount As Integer = firstPartNamesList.Count
        If firstPartNamesCount <> 0 Then
            firstPartNames = String.Join(" ", firstPartNamesList)
            If totalNamesLength > firstPartNamesCount Then
                ' Skipping the names the first part took keeps each name in at most one part. An
                ' empty input leaves both parts as empty strings.
                Dim secondPartNamesList = allNamesEnumerable.Skip(firstPartNamesCount).JoinableValues(1, 40).ToList()
                If secondPartNamesList IsNot Nothing AndAlso secondPartNamesList.Any() Then
                    secondPartNames = String.Join(" ", secondPartNamesList)
                End If
            End If
        End If
        Return (firstPartNames, secondPartNames)
    End Function
End Class
