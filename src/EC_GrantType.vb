' Holds grant type data: an id, a description, a threshold and the names of who added or last
' changed the record. Every field except GrantTypeID starts as "", while GrantTypeID starts as
' Nothing.
Imports System
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Public Class EC_GrantType

    Private _strGrantTypeId As String
    Public Property GrantTypeID() As String
        Get
            Return _strGrantTypeId
        End Get
        Set(ByVal Value As String)
            _strGrantTypeId = Value
        End Set
    End Property

    Private _strDescription As String = ""
    Public Property Description() As String
        Get
            Return _strDescription
        End Get
        Set(ByVal Value As String)
            _strDescription = Value
        End Set
    End Property

    ''' <summary>
    ''' Threshold is held as text, and nothing here checks or converts it to a number.
    ''' </summary>
    Private _strThreshold As String = ""
    Public Property Threshold() As String
        Get
            Return _strThreshold
        End Get
        Set(ByVal Value As String)
            _strThreshold = Value
        End Set
    End Property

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
