' Shows and edits one contact item from the /Contacts folder, building on ItemDetailsPage. On
' every Load, including postbacks, it builds the photo URL, sets the page and document titles to
' the contact's name, and loads translated field labels. Populate fills the form from the item,
' PopulateFromPostBack refills it from posted form values, and SetItemProperties writes posted
' values back to the item. All reads and writes go through Item with ItemId. Accessors return
' empty or do nothing when Item is Nothing, and CreationMode makes reads return empty values or a
' placeholder name.
Imports CylaTia.Clients.Web
Imports System.Web.UI.WebControls
Imports CylaTia.Administration

Public Class ContactDetails
    Inherits ItemDetailsPage

    ''' <summary>
    ''' Photo request URL, set in the Load handler from the ID and Folder request arguments.
    ''' </summary>
    Public ImageURL As String
    Public bAllowPictureEdit As Boolean = True

    ''' <summary>
    ''' True only when the product version reported by modConfig is 10 or higher; for example, 9
    ''' gives False.
    ''' </summary>
    Public Function AllowPhoto() As Boolean

        Dim bAllowPhoto As Boolean = modConfig.GetProductVersion("") >= 10

        Return bAllowPhoto

    End Function

    ''' <summary>
    ''' Hides the photo while adding: Op=add in any case (for example ADD) gives False, and a
    ''' missing, empty or other Op gives True.
    ''' </summary>
    Public Function ShowPhoto() As Boolean

        Dim bShowPhoto As Boolean = True

        Dim Operation As String = ParseRequestArgument("Op", ArgumentShape.Nothing, "")

        If Not String.IsNullOrEmpty(Operation) Then

            If Operation.ToLower = "add" Then

                bShowPhoto = False

            End If

        End If

        Return bShowPhoto

    End Function

    ''' <summary>
    ''' Relative path of the request servlet, also used as the base of the photo URL.
    ''' </summary>
    Public Function GetScriptProcessorPath() As String
        Dim sScriptProcessorPath As String = "Servlet/Request.aspx"

        Return sScriptProcessorPath
    End Function

    ''' <summary>
    ''' Builds the photo request by appending Cmd, Folder, ID, Options, the request's URI, the
    ''' session's ME_SID and a TS value to the script processor path. An empty folder falls back to
    ''' /Contacts, and the $DIRECTORY default applies only when no folder argument is passed.
    ''' </summary>
    Private Function GetPhotoQueryString(ByVal sContactID As String, Optional ByVal sSubfolder As String = "$DIRECTORY") As String

        If String.IsNullOrEmpty(sSubfolder) Then

            sSubfolder = "/Contacts"
        End If


        ' TS is the current time as an OLE Automation date, so each call yields a different URL.
        Dim sQueryString As String = GetScriptProcessorPath() & "?Cmd=GET-CONTACT&Folder=" & sSubfolder & "&ID=" & sContactID & _
                                     "&Options=PHOTO&URI=" & ParseRequestArgument("URI", ArgumentShape.Nothing, "") & "&ME_SID=" & Session("ME_SID") & _
                                     "&TS=" & Now.ToOADate


        Return sQueryString
    End Function

    ''' <summary>
    ''' ContactDisplayName is read here for the titles, so its cache is filled on the first read of
    ''' the request.
    ''' </summary>
    Protected Sub PageLoadHandler(sender As Object, e As EventArgs) Handles Me.Load

        ' build the url for the image request
        ImageURL = GetPhotoQueryString(ParseRequestArgument("ID", ArgumentShape.Nothing, ""), ParseRequestArgument("Folder", ArgumentShape.ValidPrintableString, ""))

        ' force the page and document title to be the name of the contact

        ContactDetailsPage.Title = ContactDisplayName
        ContactDetailsDocument.Title = ContactDisplayName

        ' Load control labels
        DisplayName.Label = GetText("[ME_TXT-FullName]", True)
        EmailAddress.Label = GetText("[ME_TXT-Email]", True)
        MobilePhone.Label = GetText("[ME_TXT-Phone(M)]", True)
        WorkPhone.Label = GetText("[ME_TXT-Phone(W)]", True)
        HomePhone.Label = GetText("[ME_TXT-Phone(H)]", True)
        StreetAddress.Label = GetText("[ME_TXT-StreetAddress]", True)
        Locality.Label = GetText("[ME_TXT-Locality]", True)
        StateOrProvince.Label = GetText("[ME_TXT-State]", True)
        PostalCode.Label = GetText("[ME_TXT-PostalCode]", True)
        Country.Label = GetText("[ME_TXT-Country]", True)
        Company.Label = GetText("[ME_TXT-Company]", True)
        Department.Label = GetText("[ME_TXT-Department]", True)
        Notes.Label = GetText("[ME_TXT-Notes]", True)
        Notes.Placeholder = GetText("[ME_TXT-Notes]", True)


    End Sub

    ''' <summary>
    ''' Cache for the display name; once it is non-empty, the getter returns it without reading the
    ''' item again.
    ''' </summary>
    Private _ContactDisplayName As String
    Public Property ContactDisplayName As String
        Get
            ' An empty cache is filled on read: creation mode gives "New Contact", and otherwise
            ' PR_DISPLAY_NAME passed through WebPrep_String. With no Item the cache stays empty
            ' and is tried again on the next read.
            If String.IsNullOrEmpty(_ContactDisplayName) Then

                If CreationMode Then

                    _ContactDisplayName = "New Contact"

                ElseIf Not Item Is Nothing Then

                    _ContactDisplayName = MessageList.WebPrep_String(Item.GetProperty(Me.ItemId, "PR_DISPLAY_NAME"))

                End If


            End If

            Return _ContactDisplayName
        End Get


        Set(value As String)
            ' The cache keeps the value as given, so after a set the getter returns it without
            ' WebPrep_String, while the item receives it MIME-header encoded as UTF-8.
            _ContactDisplayName = value
            If Not Item Is Nothing Then
                Item.SetProperty(Me.ItemId, "PR_DISPLAY_NAME", PriraTo.TransferEncoding.EncodeMIMEHeader(value, "UTF-8", False, False), -1)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The email and phone properties read empty in creation mode or without an Item. Their setters
    ''' store the value unencoded, unlike ContactDisplayName and SetContactProperty's default.
    ''' </summary>
    Public Property ContactEmailAddress As String
        Get
            Dim sValue As String = String.Empty

            If Not CreationMode Then

                If Not Item Is Nothing Then

                    sValue = Item.GetProperty(Me.ItemId, "PR_EMAIL_ADDRESS")

                End If

            End If

            Return sValue
        End Get
        Set(value As String)
            If Not Item Is Nothing Then
                Item.SetProperty(Me.ItemId, "PR_EMAIL_ADDRESS", value, -1)
            End If
        End Set
    End Property

    Public Property ContactMobilePhone As String
        Get
            Dim sValue As String = String.Empty

            If Not CreationMode Then

                If Not Item Is Nothing Then

                    sValue = Item.GetProperty(Me.ItemId, "PR_CELLULAR_TELEPHONE_NUMBER")

                End If

            End If

            Return sValue
        End Get
        Set(value As String)
            If Not Item Is Nothing Then
                Item.SetProperty(Me.ItemId, "PR_CELLULAR_TELEPHONE_NUMBER", value, -1)
            End If
        End Set
    End Property

    Public Property ContactHomePhone As String
        Get
            Dim sValue As String = String.Empty

            If Not CreationMode Then

                If Not Item Is Nothing Then

                    sValue = Item.GetProperty(Me.ItemId, "PR_HOME_TELEPHONE_NUMBER")

                End If

            End If

            Return sValue
        End Get
        Set(value As String)
            If Not Item Is Nothing Then
                Item.SetProperty(Me.ItemId, "PR_HOME_TELEPHONE_NUMBER", value, -1)
            End If
        End Set
    End Property

    Public Property ContactWorkPhone As String
        Get
            Dim sValue As String = String.Empty

            If Not CreationMode Then

                If Not Item Is Nothing Then

                    sValue = Item.GetProperty(Me.ItemId, "PR_WORK_TELEPHONE_NUMBER")

                End If

            End If

            Return sValue
        End Get
        Set(value As String)
            If Not Item Is Nothing Then
                Item.SetProperty(Me.ItemId, "PR_WORK_TELEPHONE_NUMBER", value, -1)
            End If
        End Set
    End Property

    ''' <summary>
    ''' FolderName, ItemClass and ListPage are the values this page supplies to ItemDetailsPage.
    ''' </summary>
    Protected Overrides ReadOnly Property FolderName As String
        Get
            Return "/Contacts"
        End Get
    End Property

    Protected Overrides ReadOnly Property ItemClass As Long
        Get
            Return 1
        End Get
    End Property

    Protected Overrides ReadOnly Property ListPage As String
        Get
            Return "Contacts.aspx"
        End Get
    End Property

    ''' <summary>
    ''' Always returns True, so no submitted field is rejected.
    ''' </summary>
    Protected Overrides Function ValidateDetails() As Boolean

        Return True
    End Function

    ''' <summary>
    ''' In creation mode the core fields get empty values, except DisplayName, which gets "New
    ''' Contact" unless the cache already holds a name. The remaining fields keep whatever they
    ''' already held.
    ''' </summary>
    Protected Overrides Sub Populate()

        ' First the properties
        DisplayName.Value = ContactDisplayName
        EmailAddress.Value = ContactEmailAddress
        MobilePhone.Value = ContactMobilePhone
        HomePhone.Value = ContactHomePhone
        WorkPhone.Value = ContactWorkPhone

        ' Set the focus on the first field
        DisplayName.Focused = CreationMode

        ' Remaining fields:
        If Not CreationMode Then
            StreetAddress.Value = GetContactProperty("PR_STREET_ADDRESS")
            Locality.Value = GetContactProperty("PR_LOCALITY")
            StateOrProvince.Value = GetContactProperty("PR_STATE_OR_PROVINCE")
            PostalCode.Value = GetContactProperty("PR_POSTAL_CODE")
            Country.Value = GetContactProperty("PR_COUNTRY")
            Company.Value = GetContactProperty("PR_COMPANY_NAME")
            Department.Value = GetContactProperty("PR_DEPARTMENT_NAME")
            ' Notes are read raw, skipping WebPrep_String, which matches the raw write in
            ' SetItemProperties.
            Notes.Value = GetContactProperty("PR_NOTE_UNICODE", True)
        End If

    End Sub

    ''' <summary>
    ''' Copies the posted values back into the controls so the form shows what was submitted;
    ''' nothing is read from the item here.
    ''' </summary>
    Protected Overrides Sub PopulateFromPostBack()

        ' Core properties
        DisplayName.Value = ParseRequestArgument("DisplayName", ArgumentShape.Nothing, "")
        EmailAddress.Value = ParseRequestArgument("EmailAddress", ArgumentShape.Nothing, "")
        MobilePhone.Value = ParseRequestArgument("MobilePhone", ArgumentShape.Nothing, "")
        WorkPhone.Value = ParseRequestArgument("WorkPhone", ArgumentShape.Nothing, "")
        HomePhone.Value = ParseRequestArgument("HomePhone", ArgumentShape.Nothing, "")

        ' Remaining fields
        StreetAddress.Value = ParseRequestArgument("StreetAddress", ArgumentShape.Nothing, "")
        Locality.Value = ParseRequestArgument("Locality", ArgumentShape.Nothing, "")
        StateOrProvince.Value = ParseRequestArgument("StateOrProvince", ArgumentShape.Nothing, "")
        PostalCode.Value = ParseRequestArgument("PostalCode", ArgumentShape.Nothing, "")
        Country.Value = ParseRequestArgument("Country", ArgumentShape.Nothing, "")
        Company.Value = ParseRequestArgument("Company", ArgumentShape.Nothing, "")
        Department.Value = ParseRequestArgument("Department", ArgumentShape.Nothing, "")
        Notes.Value = ParseRequestArgument("Notes", ArgumentShape.Nothing, "")

    End Sub

    ''' <summary>
    ''' Setting ContactDisplayName here also replaces the cached name, so later reads of it return
    ''' the posted name.
    ''' </summary>
    Protected Overrides Sub SetItemProperties()

        ContactDisplayName = ParseRequestArgument("DisplayName", ArgumentShape.Nothing, "")
        ContactEmailAddress = ParseRequestArgument("EmailAddress", ArgumentShape.Nothing, "")
        ContactMobilePhone = ParseRequestArgument("MobilePhone", ArgumentShape.Nothing, "")
        ContactWorkPhone = ParseRequestArgument("WorkPhone", ArgumentShape.Nothing, "")
        ContactHomePhone = ParseRequestArgument("HomePhone", ArgumentShape.Nothing, "")

        ' Remaining fields
        SetContactProperty("PR_STREET_ADDRESS", ParseRequestArgument("StreetAddress", ArgumentShape.Nothing, ""))
        SetContactProperty("PR_LOCALITY", ParseRequestArgument("Locality", ArgumentShape.Nothing, ""))
        SetContactProperty("PR_STATE_OR_PROVINCE", ParseRequestArgument("StateOrProvince", ArgumentShape.Nothing, ""))
        SetContactProperty("PR_POSTAL_CODE", ParseRequestArgument("PostalCode", ArgumentShape.Nothing, ""))
        SetContactProperty("PR_COUNTRY", ParseRequestArgument("Country", ArgumentShape.Nothing, ""))
        SetContactProperty("PR_COMPANY_NAME", ParseRequestArgument("Company", ArgumentShape.Nothing, ""))
        SetContactProperty("PR_DEPARTMENT_NAME", ParseRequestArgument("Department", ArgumentShape.Nothing, ""))
        ' Notes are parsed as FormattedText and written raw, without MIME-header encoding, while
        ' the other remaining fields are encoded as UTF-8 headers.
        SetContactProperty("PR_NOTE_UNICODE", ParseRequestArgument("Notes", ArgumentShape.FormattedText, ""), True)


    End Sub

    ''' <summary>
    ''' Returns the upload limit in kilobytes, fixed at 1024, which is 1 MB.
    ''' </summary>
    Public Function GetMaximumUploadSize() As Integer

        Dim iMaxInKb As Integer

        Try
            iMaxInKb = 1024
        Catch exError As Exception

            iMaxInKb = 0
        End Try

        Return iMaxInKb
    End Function

    ''' <summary>
    ''' Returns empty in creation mode or without an Item. Otherwise it returns the stored value
    ''' passed through WebPrep_String unless bRawValue is set. A Nothing value from the item is
    ''' returned as Nothing, not as empty.
    ''' </summary>
    Private Function GetContactProperty(ByVal sName As String, Optional ByVal bRawValue As Boolean = False) As String

        Dim sValue As String = String.Empty

        If Not CreationMode AndAlso Not Item Is Nothing Then

            sValue = Item.GetProperty(Me.ItemId, sName)

            If bRawValue = False AndAlso Not sValue Is Nothing Then

                sValue = MessageList.WebPrep_String(sValue)

            End If

        End If

        Return sValue

    End Function

    ''' <summary>
    ''' Does nothing without an Item or for a Nothing value, so the stored property stays unchanged,
    ''' but an empty string is still written. Values are MIME-header encoded as UTF-8 unless
    ''' bRawValue is set.
    ''' </summary>
    Private Sub SetContactProperty(ByVal sName As String, ByVal sValue As String, Optional ByVal bRawValue As Boolean = False)

        If Not Item Is Nothing Then

            If Not sValue Is Nothing Then

                If Not bRawValue Then
                    Item.SetProperty(Me.ItemId, sName, PriraTo.TransferEncoding.EncodeMIMEHeader(sValue, "UTF-8", False, False), -1)
                Else
                    Item.SetProperty(Me.ItemId, sName, sValue, -1)
                End If
            End If


        End If

    End Sub

End Class
