' Holds one record's worth of text values in memory, with one private string field behind each
' public read-write property. Callers fill an instance by setting properties and read them back
' later; there is no shared or static data, no validation and no required order of calls. Every
' value is kept as a String whatever it holds, so any parsing, checking or formatting happens in
' the code that uses the object.
Imports System
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient


''' <summary>
''' Has only the implicit parameterless constructor, so a new instance can be used at once, with
''' every property reading back as an empty string.
''' </summary>
Public Class EC_Client
    ''' <summary>
    ''' Each backing field starts as an empty string rather than Nothing, so a property that was
    ''' never assigned returns "" and can be concatenated, trimmed or compared without a null check.
    ''' That holds only until a caller assigns Nothing through a setter, which stores it as given.
    ''' </summary>
    Private _strApplIDN As String = ""
    Private _strTitle As String = ""
    Private _strSurname As String = ""
    Private _strName As String = ""
    Private _strMaritalStatus As String = ""
    Private _strTelephone As String = ""
    Private _strMobile As String = ""
    Private _strAddress As String = ""
    Private _strPostcode As String = ""
    Private _strEmail As String = ""
    Private _strEthnicity As String = ""
    Private _strReligion As String = ""
    Private _strPartDOB As String = ""
    Private _strPension As String = ""
    Private _strOccupPension As String = ""
    Private _strPensionCredit As String = ""
    Private _strIncomeSupport As String = ""
    Private _strOtherIncome As String = ""
    Private _strSavings As String = ""
    Private _strOtherOccupants As String = ""
    Private _strAgeProperty As String = ""
    Private _strPropertyType As String = ""
    Private _strTenure As String = ""
    Private _strMortgage As String = ""
    Private _strLoftInsulation As String = ""
    Private _strDeedOrganized As String = ""
    Private _strNameDeed As String = ""
    Private _strWhereHeld As String = ""
    Private _strProveTitle As String = ""
    Private _strMortConsent As String = ""
    Private _strLandConsent As String = ""
    Private _strTenancyAgree As String = ""
    Private _strContactName1 As String = ""
    Private _strContactName2 As String = ""
    Private _strContactName3 As String = ""
    Private _strGender As String = ""
    Private _strProfessionalId As String = ""
    Private _strSavingAmount As String = ""
    Private _strComments As String = ""
    Private _strPartIDN As String = ""
    Private _strApplDOB As String = ""
    Private _strAddedBy As String = ""
    Private _strChangedBy As String = ""

    Public Property ApplIDN() As String
        Get
            Return _strApplIDN
        End Get
        Set(ByVal value As String)
            ' Stores the value exactly as passed, with no trimming, length limit or format check,
            ' so " 123 " keeps its spaces. Every other setter in the class behaves the same way.
            _strApplIDN = value
        End Set
    End Property

    Public Property Title() As String
        Get
            Return _strTitle
        End Get
        Set(ByVal value As String)
            _strTitle = value
        End Set
    End Property

    Public Property Surname() As String
        Get
            Return _strSurname
        End Get
        Set(ByVal value As String)
            _strSurname = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _strName
        End Get
        Set(ByVal value As String)
            _strName = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts any text, because no fixed set of allowed values is enforced here. The same is true
    ''' of the other status-like properties such as Gender, Tenure and PropertyType.
    ''' </summary>
    Public Property MaritalStatus() As String
        Get
            Return _strMaritalStatus
        End Get
        Set(ByVal value As String)
            _strMaritalStatus = value
        End Set
    End Property

    Public Property Telephone() As String
        Get
            Return _strTelephone
        End Get
        Set(ByVal value As String)
            _strTelephone = value
        End Set
    End Property

    Public Property Mobile() As String
        Get
            Return _strMobile
        End Get
        Set(ByVal value As String)
            _strMobile = value
        End Set
    End Property

    Public Property Address() As String
        Get
            Return _strAddress
        End Get
        Set(ByVal value As String)
            _strAddress = value
        End Set
    End Property

    Public Property Postcode() As String
        Get
            Return _strPostcode
        End Get
        Set(ByVal value As String)
            _strPostcode = value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return _strEmail
        End Get
        Set(ByVal value As String)
            _strEmail = value
        End Set
    End Property

    Public Property Ethnicity() As String
        Get
            Return _strEthnicity
        End Get
        Set(ByVal value As String)
            _strEthnicity = value
        End Set
    End Property

    Public Property Religion() As String
        Get
            Return _strReligion
        End Get
        Set(ByVal value As String)
            _strReligion = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as raw text, so comparing two such values compares strings, not dates or numbers. Under
    ''' ordinal ordering "9" sorts after "10" because '9' is greater than '1'. Convert before
    ''' sorting or doing arithmetic.
    ''' </summary>
    Public Property PartDOB() As String
        Get
            Return _strPartDOB
        End Get
        Set(ByVal value As String)
            _strPartDOB = value
        End Set
    End Property

    Public Property Pension() As String
        Get
            Return _strPension
        End Get
        Set(ByVal value As String)
            _strPension = value
        End Set
    End Property

    Public Property OccupPension() As String
        Get
            Return _strOccupPension
        End Get
        Set(ByVal value As String)
            _strOccupPension = value
        End Set
    End Property


    Public Property PensionCredit() As String
        Get
            Return _strPensionCredit
        End Get
        Set(ByVal value As String)
            _strPensionCredit = value
        End Set
    End Property


    Public Property IncomeSupport() As String
        Get
            Return _strIncomeSupport
        End Get
        Set(ByVal value As String)
            _strIncomeSupport = value
        End Set
    End Property

    Public Property OtherIncome() As String
        Get
            Return _strOtherIncome
        End Get
        Set(ByVal value As String)
            _strOtherIncome = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of SavingAmount further down; setting one never changes the other, so code that
    ''' needs both must assign both.
    ''' </summary>
    Public Property Savings() As String
        Get
            Return _strSavings
        End Get
        Set(ByVal value As String)
            _strSavings = value
        End Set
    End Property

    Public Property OtherOccupants() As String
        Get
            Return _strOtherOccupants
        End Get
        Set(ByVal value As String)
            _strOtherOccupants = value
        End Set
    End Property

    Public Property AgeProperty() As String
        Get
            Return _strAgeProperty
        End Get
        Set(ByVal value As String)
            _strAgeProperty = value
        End Set
    End Property

    Public Property PropertyType() As String
        Get
            Return _strPropertyType
        End Get
        Set(ByVal value As String)
            _strPropertyType = value
        End Set
    End Property

    ''' <summary>
    ''' Like every property here, reading it has no side effects and setting it changes only its own
    ''' field, so properties can be assigned in any order.
    ''' </summary>
    Public Property Tenure() As String
        Get
            Return _strTenure
        End Get
        Set(ByVal value As String)
            _strTenure = value
        End Set
    End Property

    Public Property Mortgage() As String
        Get
            Return _strMortgage
        End Get
        Set(ByVal value As String)
            _strMortgage = value
        End Set
    End Property

    Public Property LoftInsulation() As String
        Get
            Return _strLoftInsulation
        End Get
        Set(ByVal value As String)
            _strLoftInsulation = value
        End Set
    End Property

    Public Property DeedOrganized() As String
        Get
            Return _strDeedOrganized
        End Get
        Set(ByVal value As String)
            _strDeedOrganized = value
        End Set
    End Property

    Public Property NameDeed() As String
        Get
            Return _strNameDeed
        End Get
        Set(ByVal value As String)
            _strNameDeed = value
        End Set
    End Property

    Public Property WhereHeld() As String
        Get
            Return _strWhereHeld
        End Get
        Set(ByVal value As String)
            _strWhereHeld = value
        End Set
    End Property

    Public Property ProveTitle() As String
        Get
            Return _strProveTitle
        End Get
        Set(ByVal value As String)
            _strProveTitle = value
        End Set
    End Property

    Public Property MortConsent() As String
        Get
            Return _strMortConsent
        End Get
        Set(ByVal value As String)
            _strMortConsent = value
        End Set
    End Property

    Public Property LandConsent() As String
        Get
            Return _strLandConsent
        End Get
        Set(ByVal value As String)
            _strLandConsent = value
        End Set
    End Property

    Public Property TenancyAgree() As String
        Get
            Return _strTenancyAgree
        End Get
        Set(ByVal value As String)
            _strTenancyAgree = value
        End Set
    End Property

    ''' <summary>
    ''' ContactName1 to ContactName3 are three separate slots, not a collection. A fourth contact
    ''' would need its own field and property, and there is no count of how many are filled.
    ''' </summary>
    Public Property ContactName1() As String
        Get
            Return _strContactName1
        End Get
        Set(ByVal value As String)
            _strContactName1 = value
        End Set
    End Property

    Public Property ContactName2() As String
        Get
            Return _strContactName2
        End Get
        Set(ByVal value As String)
            _strContactName2 = value
        End Set
    End Property

    Public Property ContactName3() As String
        Get
            Return _strContactName3
        End Get
        Set(ByVal value As String)
            _strContactName3 = value
        End Set
    End Property

    Public Property Gender() As String
        Get
            Return _strGender
        End Get
        Set(ByVal value As String)
            _strGender = value
        End Set
    End Property

    ''' <summary>
    ''' The property is spelled ProfessionalID while its field ends in "Id". Code that binds or
    ''' reflects by name must use the property name, not the field name.
    ''' </summary>
    Public Property ProfessionalID() As String
        Get
            Return _strProfessionalId
        End Get
        Set(ByVal value As String)
            _strProfessionalId = value
        End Set
    End Property

    Public Property SavingAmount() As String
        Get
            Return _strSavingAmount
        End Get
        Set(ByVal value As String)
            _strSavingAmount = value
        End Set
    End Property

    ''' <summary>
    ''' Free text with no length bound here, so any limit imposed where the value is stored has to
    ''' be checked by the caller before saving.
    ''' </summary>
    Public Property Comments() As String
        Get
            Return _strComments
        End Get
        Set(ByVal value As String)
            _strComments = value
        End Set
    End Property

    ''' <summary>
    ''' PartIDN and ApplIDN are separate strings; the class does not enforce any relation between
    ''' them, such as one being required when the other is set.
    ''' </summary>
    Public Property PartIDN() As String
        Get
            Return _strPartIDN
        End Get
        Set(ByVal value As String)
            _strPartIDN = value
        End Set
    End Property

    ''' <summary>
    ''' Like PartDOB, this is plain text with no date parsing, so an empty string is a valid stored
    ''' state and means only that nothing was assigned.
    ''' </summary>
    Public Property ApplDOB() As String
        Get
            Return _strApplDOB
        End Get
        Set(ByVal value As String)
            _strApplDOB = value
        End Set
    End Property

    ''' <summary>
    ''' Filled only when a caller sets it; the class does not stamp it automatically when an
    ''' instance is created.
    ''' </summary>
    Public Property AddedBy() As String
        Get
            Return _strAddedBy
        End Get
        Set(ByVal value As String)
            _strAddedBy = value
        End Set
    End Property

    Public Property ChangedBy() As String
        Get
            ' ChangedBy is not updated when other properties change, so recording who edited the
            ' record is left to the code that sets it.
            Return _strChangedBy
        End Get
        Set(ByVal value As String)
            _strChangedBy = value
        End Set
    End Property

End Class
