' Stand-in for the mail server's item store (CylaTia.Store): a mailbox folder holds one readable
' "Name=Value" file per item, <data>/<postoffice>/<mailbox>/<folder>/<id>.item.
Imports System.IO

Namespace CylaTia.Store

    Public Enum MessageClassType
        CYLATIA_CLASS_CONTACT = 3
    End Enum

    Public Class StoreItem
        Public Postoffice As String = ""
        Public Mailbox As String = ""
        Public Folder As String = ""
        Public MessageClass As Long

        Private ReadOnly Items As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly Changed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private SelectedID As String = ""

        Private Function FolderPath() As String
            Return DataFolder.MailboxPath(Postoffice, Mailbox, Folder)
        End Function

        Private Function Item(ByVal ID As String) As Dictionary(Of String, String)
            Dim Properties As Dictionary(Of String, String) = Nothing
            If Not Items.TryGetValue(ID, Properties) Then
                Properties = DataFolder.Load(Path.Combine(FolderPath(), ID & ".item"))
                Items(ID) = Properties
            End If
            Return Properties
        End Function

        ' The ids of the folder's stored items.
        Friend Function ItemIDs() As IEnumerable(Of String)
            If Not IO.Directory.Exists(FolderPath()) Then Return New String() {}
            Return IO.Directory.GetFiles(FolderPath(), "*.item").Select(Function(f) Path.GetFileNameWithoutExtension(f))
        End Function

        ' Nonzero when the folder is open; a folder is made on first use.
        Public Function OpenFolder(Optional ByVal Mode As Long = 0) As Long
            IO.Directory.CreateDirectory(FolderPath())
            Return 1
        End Function

        Public Sub CloseFolder()
            Items.Clear()
            Changed.Clear()
            SelectedID = ""
        End Sub

        Public Function GenerateUID() As String
            Return Guid.NewGuid().ToString("N").ToUpperInvariant()
        End Function

        ' Starts an item, or takes up the stored one of that id; Save writes it.
        Public Function CreateItem(ByVal ID As String) As Long
            Item(ID)
            Changed.Add(ID)
            Return 1
        End Function

        Public Sub SetProperty(ByVal ID As String, ByVal Name As String, ByVal Value As Object)
            Item(ID)(Name) = If(TypeOf Value Is Date, DataFolder.DateText(CDate(Value)), CStr(Value))
            Changed.Add(ID)
        End Sub

        ' "" when unset; the id "" reads the item that SelectItemByField selected.
        Public Function GetProperty(ByVal ID As String, ByVal Name As String) As String
            If ID = "" Then ID = SelectedID
            If ID = "" Then Return ""
            Return Item(ID).ValueOf(Name)
        End Function

        ' Writes the changed items, stamped with the modified date; 1 on success.
        Public Function Save() As Long
            Dim Modified As String = DataFolder.DateText(Date.UtcNow)
            For Each ID As String In Changed
                Item(ID)("ME_ITEM_MODIFIEDDATE") = Modified
                Item(ID)("ME_MODIFIED_DATE") = Modified
                DataFolder.Save(Path.Combine(FolderPath(), ID & ".item"), Item(ID))
            Next
            Changed.Clear()
            Return 1
        End Function

        ' Selects the first item whose field holds Value; APPOINTMENTUID is PR_BNP_AppointmentUID.
        Public Function SelectItemByField(ByVal Field As String, ByVal Value As String) As Long
            If String.IsNullOrEmpty(Value) Then Return 0
            If Field = "APPOINTMENTUID" Then Field = "PR_BNP_AppointmentUID"
            For Each ID As String In ItemIDs()
                If GetProperty(ID, Field) = Value Then
                    SelectedID = ID
                    Return 1
                End If
            Next
            Return 0
        End Function
    End Class

End Namespace
