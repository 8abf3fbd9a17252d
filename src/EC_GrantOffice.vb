' Holds grant office data and its advisor links, which CC_GrantOffice fills when reading and
' passes to its insert, update and delete procedures.
Imports System
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Public Class EC_GrantOffice

    Private _strGrantOfficeID As String
    Public Property GrantOfficeID() As String
        Get
            Return _strGrantOfficeID
        End Get
        Set(ByVal Value As String)
            _strGrantOfficeID = Value
        End Set
    End Property

    Private _strName As String
    Public Property Name() As String
        Get
            Return _strName
        End Get
        Set(ByVal Value As String)
            _strName = Value
        End Set
    End Property

    Private _strAddress As String
    Public Property Address() As String
        Get
            Return _strAddress
        End Get
        Set(ByVal Value As String)
            _strAddress = Value
        End Set
    End Property

    Private _strPostcode As String
    Public Property Postcode() As String
        Get
            Return _strPostcode
        End Get
        Set(ByVal Value As String)
            _strPostcode = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing means no advisors. Saving then inserts none, and an update leaves the office with
    ''' none after its existing links are cleared.
    ''' </summary>
    Private _Advisors() As EC_GrantOffice_Advisor
    Public Property Advisors() As EC_GrantOffice_Advisor()
        Get
            Return _Advisors
        End Get
        Set(ByVal Value As EC_GrantOffice_Advisor())
            _Advisors = Value
        End Set
    End Property

    ''' <summary>
    ''' AddedBy and ChangedBy start as "", unlike the other string fields, which start as Nothing
    ''' until they are set or loaded.
    ''' </summary>
    Private _strAddedBy As String = ""
    Public Property AddedBy() As String
        Get
            Return _strAddedBy
        End Get
        Set(ByVal Value As String)
            _strAddedBy = Value
        End Set
    End Property

    Private _strChangedBy As String = ""
    Public Property ChangedBy() As String
        Get
            Return _strChangedBy
        End Get
        Set(ByVal Value As String)
            _strChangedBy = Value
        End Set
    End Property

End Class

''' <summary>
''' Represents one advisor link. When saving, only UserID is sent, because the office id and the
''' audit names come from the parent EC_GrantOffice.
''' </summary>
Public Class EC_GrantOffice_Advisor
    Private _strGrantOfficeId As String
    Public Property GrantOfficeID() As String
        Get
            Return _strGrantOfficeId
        End Get
        Set(ByVal Value As String)
            _strGrantOfficeId = Value
        End Set
    End Property

    Private _nUserId As Integer
    Public Property UserID() As Integer
        Get
            Return _nUserId
        End Get
        Set(ByVal Value As Integer)
            _nUserId = Value
        End Set
    End Property


    ''' <summary>
    ''' AccessGroup is filled when reading but is not sent by any save path.
    ''' </summary>
    Private _strAccessGroup As String
    Public Property AccessGroup() As String
        Get
            Return _strAccessGroup
        End Get
        Set(ByVal Value As String)
            _strAccessGroup = Value
        End Set
    End Property

End Class
