''' <summary>
''' Carries one contractor's data between CC_Contractor and its callers as plain fields behind
''' get/set properties, with no validation or logic of its own. CC_Contractor.GetContractorByID
''' fills it from a reader, and the save, update and delete methods read it to build
''' stored-procedure parameters. Every field is text except the integer id; this includes ValueWork,
''' which the save methods convert to a decimal.
''' </summary>
Public Class EC_Contractor

    ''' <summary>
    ''' Defaults to 0, the same value GetContractorByID stores for a NULL id or when no row comes
    ''' back, so 0 marks a contractor without a database id. UpdateContractor and DeleteContractor
    ''' send it unchanged.
    ''' </summary>
    Private _nContractorId As Integer
    ''' <summary>
    ''' Every string field starts as an empty string rather than Nothing, so a fresh object sends
    ''' empty text to the insert procedure for any field that was never set.
    ''' </summary>
    Private _strCompanyName As String = ""
    Private _strAddress As String = ""
    Private _strTelephone As String = ""
    Private _strFax As String = ""
    Private _strEmail As String = ""
    Private _strMobile As String = ""
    ''' <summary>
    ''' Location and WarrantyID are sent as two-character Char parameters and VATReg as a
    ''' one-character one. GetDataForControls returns tables named LOCATIONS and WARRANTY alongside
    ''' them.
    ''' </summary>
    Private _strLocation As String = ""
    Private _strVatReg As String = ""
    Private _strWarrantyId As String = ""
    Private _strVatNumber As String = ""
    Private _strContactName As String = ""
    ''' <summary>
    ''' Holds a decimal amount as text. An empty value means no amount and is sent as NULL; anything
    ''' else must parse with Convert.ToDecimal when saved.
    ''' </summary>
    Private _strValueWork As String = ""
    Private _strPostcode As String = ""
    ''' <summary>
    ''' AddedBy is sent only by the insert, while ChangedBy is sent by the insert, the update and
    ''' the delete.
    ''' </summary>
    Private _strAddedBy As String = ""
    Private _strChangedBy As String = ""

    Public Property ContractorId() As Integer
        Get
            Return _nContractorId
        End Get

        Set(ByVal Value As Integer)
            _nContractorId = Value
        End Set
    End Property

    Public Property CompanyName() As String
        Get
            Return _strCompanyName
        End Get

        Set(ByVal Value As String)
            _strCompanyName = Value
        End Set
    End Property

    Public Property Address() As String
        Get
            Return _strAddress
        End Get

        Set(ByVal Value As String)
            _strAddress = Value
        End Set
    End Property

    Public Property Telephone() As String
        Get
            Return _strTelephone
        End Get

        Set(ByVal Value As String)
            _strTelephone = Value
        End Set
    End Property

    Public Property Fax() As String
        Get
            Return _strFax
        End Get

        Set(ByVal Value As String)
            _strFax = Value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return _strEmail
        End Get

        Set(ByVal Value As String)
            _strEmail = Value
        End Set
    End Property

    Public Property Mobile() As String
        Get
            Return _strMobile
        End Get

        Set(ByVal Value As String)
            _strMobile = Value
        End Set
    End Property

    Public Property Location() As String
        Get
            Return _strLocation
        End Get

        Set(ByVal Value As String)
            _strLocation = Value
        End Set
    End Property

    Public Property VATReg() As String
        Get
            Return _strVatReg
        End Get

        Set(ByVal Value As String)
            _strVatReg = Value
        End Set
    End Property

    Public Property WarrantyID() As String
        Get
            Return _strWarrantyId
        End Get

        Set(ByVal Value As String)
            _strWarrantyId = Value
        End Set
    End Property

    Public Property VATNumber() As String
        Get
            Return _strVatNumber
        End Get

        Set(ByVal Value As String)
            _strVatNumber = Value
        End Set
    End Property

    Public Property ContactName() As String
        Get
            Return _strContactName
        End Get

        Set(ByVal Value As String)
            _strContactName = Value
        End Set
    End Property

    Public Property ValueWork() As String
        Get
            Return _strValueWork
        End Get

        Set(ByVal Value As String)
            ' The setter does no check: assigning Nothing makes the ValueWork.Equals call in
            ' SaveContractor and UpdateContractor throw, and a non-numeric string fails there in
            ' Convert.ToDecimal.
            _strValueWork = Value
        End Set
    End Property

    Public Property Postcode() As String
        Get
            Return _strPostcode
        End Get

        Set(ByVal Value As String)
            _strPostcode = Value
        End Set
    End Property

    Public Property AddedBy() As String
        Get
            Return _strAddedBy
        End Get

        Set(ByVal Value As String)
            _strAddedBy = Value
        End Set
    End Property

    Public Property ChangedBy() As String
        Get
            Return _strChangedBy
        End Get

        Set(ByVal Value As String)
            _strChangedBy = Value
        End Set
    End Property


End Class
