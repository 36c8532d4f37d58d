' Stand-in for the Windows Mobile phone's contact store (Microsoft.WindowsMobile.PocketOutlook),
' which runs only on the device. It keeps the contacts in one XML file under the user's local
' application data folder, so that every session, in this run or the next, sees the same contacts.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO

Public Class OutlookSession
    Public ReadOnly Property Contacts As New ContactFolder
End Class

Public Class ContactFolder
    Public ReadOnly Property Items As New ContactCollection
End Class

Public Class ContactCollection
    Inherits Collection(Of Contact)

    Private Shared ReadOnly StorePath As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "PocketOutlook", "Contacts.xml")

    Public Sub New()
        If Not File.Exists(StorePath) Then Return
        For Each el In XDocument.Load(StorePath).Root.Elements("Contact")
            Dim con As New Contact With {.Owner = Me}
            For Each a In el.Attributes()
                Dim p = GetType(Contact).GetProperty(a.Name.LocalName)
                p.SetValue(con, TypeDescriptor.GetConverter(p.PropertyType).ConvertFromInvariantString(a.Value))
            Next
            Items.Add(con)
        Next
    End Sub

    Friend Sub Save()
        Dim root As New XElement("Contacts")
        For Each con In Me
            Dim el As New XElement("Contact")
            For Each p In GetType(Contact).GetProperties()
                Dim v = p.GetValue(con)
                If v IsNot Nothing Then el.SetAttributeValue(p.Name, TypeDescriptor.GetConverter(p.PropertyType).ConvertToInvariantString(v))
            Next
            root.Add(el)
        Next
        Directory.CreateDirectory(Path.GetDirectoryName(StorePath))
        root.Save(StorePath)
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As Contact)
        item.Owner = Me
        MyBase.InsertItem(index, item)
        Save()
    End Sub

    Protected Overrides Sub ClearItems()
        MyBase.ClearItems()
        Save()
    End Sub
End Class

Public Class Contact
    Friend Owner As ContactCollection

    ''' <summary>Writes this contact's changes to the store it was added to.</summary>
    Public Sub Update()
        Owner.Save()
    End Sub

    Public Property FileAs As String
    Public Property FirstName As String
    Public Property LastName As String
    Public Property Nickname As String
    Public Property YomiFirstName As String
    Public Property YomiLastName As String
    Public Property Birthday As Date
    Public Property HomeAddressStreet As String
    Public Property HomeAddressCity As String
    Public Property HomeAddressState As String
    Public Property HomeAddressPostalCode As String
    Public Property HomeAddressCountry As String
    Public Property MobileTelephoneNumber As String
    Public Property RadioTelephoneNumber As String
    Public Property HomeTelephoneNumber As String
    Public Property Home2TelephoneNumber As String
    Public Property HomeFaxNumber As String
    Public Property CarTelephoneNumber As String
    Public Property BusinessTelephoneNumber As String
    Public Property Business2TelephoneNumber As String
    Public Property BusinessFaxNumber As String
    Public Property CompanyTelephoneNumber As String
    Public Property AssistantTelephoneNumber As String
    Public Property PagerNumber As String
    Public Property Email1Address As String
    Public Property Email2Address As String
    Public Property Email3Address As String
    Public Property IM1Address As String
    Public Property IM2Address As String
    Public Property IM3Address As String
    Public Property JobTitle As String
    Public Property Body As String
    Public Property CompanyName As String
    Public Property Department As String
    Public Property WebPage As Uri
    Public Property Categories As String
End Class
