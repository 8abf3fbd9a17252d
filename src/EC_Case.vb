' Holds one case record as plain in-memory state. EC_Case carries a long list of string values
' plus an array of EC_CoEstimates entries, and each EC_CoEstimates carries one entry's case id,
' contractor id, name, two date strings and estimate text. Neither class reads or writes a
' database, validates input or converts formats. Every property stores what the caller sets and
' returns it unchanged, except AppSL20Rec, which converts its value to a string on write. Callers
' fill the objects property by property and read them back in any order.
Option Explicit On

Imports Microsoft.VisualBasic
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
''' <summary>
''' No constructor is declared, so a new instance needs no arguments. It starts with every string
''' property returning "", except CaseID, which returns Nothing, and CoEstimates, which also returns
''' Nothing.
''' </summary>
Public Class EC_Case
#Region "Declarations of local variables"
    ''' <summary>
    ''' This field has no initializer, so it stays Nothing until CaseID is set. VB's = operator
    ''' treats Nothing and "" as equal, but calling a member such as Length on the unset value
    ''' fails.
    ''' </summary>
    Private _strCaseId As String
    ''' <summary>
    ''' Initialized to "" so the getter returns an empty string rather than Nothing when the value
    ''' was never set. Every field from here down to _strAddedBy follows the same rule.
    ''' </summary>
    Private _strApplIDN As String = ""
    Private _strStage As String = ""
    Private _strStatus As String = ""
    Private _strReasonId As String = ""
    Private _strReminder As String = ""
    ''' <summary>
    ''' The OG-prefixed fields are independent strings. Nothing in this class ties
    ''' _strOGSGrantTypeId or _strOGSRefNum to the value held in _strOGSimult, so any consistency
    ''' between them is left to callers.
    ''' </summary>
    Private _strOGRefSche As String = ""
    Private _strOGCContact As String = ""
    Private _strOGCVisited As String = ""
    Private _strOGAmdSche As String = ""
    Private _strHA As String = ""
    ''' <summary>
    ''' Ids such as this one, _strProfessionalId, _strContractorId and _strGrantOfficeId are kept as
    ''' strings. No numeric range is enforced, and a non-numeric value is accepted exactly as given.
    ''' </summary>
    Private _strGrantTypeId As String = ""
    Private _strOGRefNum As String = ""
    Private _strOGSimult As String = ""
    Private _strOGSGrantTypeId As String = ""
    Private _strOGSRefNum As String = ""
    Private _strProfessionalId As String = ""
    ''' <summary>
    ''' The Req and Rec fields here and in the CD and App groups are separate values. Setting one
    ''' never touches its partner, so a Rec value can exist without a Req value.
    ''' </summary>
    Private _strArchSPReq As String = ""
    Private _strArchSPRec As String = ""
    Private _strArchWDReq As String = ""
    Private _strArchWDRec As String = ""
    Private _strArchBControl As String = ""
    Private _strContractorId As String = ""
    Private _strCDProof As String = ""
    Private _strCDProofReq As String = ""
    Private _strCDProofRec As String = ""
    Private _strCDLandCons As String = ""
    Private _strCDLandReq As String = ""
    Private _strCDLandRec As String = ""
    Private _strCDMortCons As String = ""
    Private _strCDMortReq As String = ""
    Private _strCDMortRec As String = ""
    ''' <summary>
    ''' Date-like values such as this one, _strCancdate and _strWCDateRec are plain strings. Their
    ''' format is whatever the caller supplies, and no parsing or range check happens.
    ''' </summary>
    Private _strAppDate As String = ""
    Private _strAppAproval As String = ""
    Private _strAppRevSch As String = ""
    Private _strAppSL20A As String = ""
    Private _strAppSl20B As String = ""
    Private _strAppSL20C As String = ""
    Private _strAppSL20Req As String = ""
    ''' <summary>
    ''' Declared as String like its neighbours, but exposed through an Object-typed property that
    ''' converts the value on write.
    ''' </summary>
    Private _strAppSL20Rec As String = ""
    ''' <summary>
    ''' Amounts such as this one, _strAppClientPortion and the WC cost and grant fields are strings.
    ''' Any arithmetic requires the caller to parse them first, and a value like "1,250.00" is kept
    ''' exactly as written.
    ''' </summary>
    Private _strAppMoney As String = ""
    Private _strAppMoneyDesc As String = ""
    Private _strAppClientPortion As String = ""
    Private _strAppFoldInt As String = ""
    Private _strAppSL21 As String = ""
    Private _strTA As String = ""
    Private _strSL21ConfAssig As String = ""
    Private _strSL21OnSite As String = ""
    Private _strWCFinalInv As String = ""
    Private _strWCNICEIC As String = ""
    Private _strWCHR7 As String = ""
    Private _strWCOtherDoc As String = ""
    Private _strWCDescDoc As String = ""
    Private _strWCBControl As String = ""
    Private _strWCCommCard As String = ""
    Private _strWCCompCard As String = ""
    Private _strWCCOS As String = ""
    Private _strWCCOMP As String = ""
    Private _strWCSnag As String = ""
    Private _strWCOverCost As String = ""
    Private _strWCGrant As String = ""
    Private _strWCSOverCost As String = ""
    Private _strWCSGrant As String = ""
    Private _strWCDateRec As String = ""
    ''' <summary>
    ''' Free text with no length limit applied in this class.
    ''' </summary>
    Private _strComments As String = ""
    Private _strCancdate As String = ""
    Private _strGrantOfficeId As String = ""
    ''' <summary>
    ''' Neither this field nor _strAddedBy is filled in automatically; each holds whatever the
    ''' caller assigns.
    ''' </summary>
    Private _strChangedBy As String = ""
    Private _strAddedBy As String = ""
    ''' <summary>
    ''' Array of estimate entries that stays Nothing until assigned. Callers must check for Nothing
    ''' before reading its Length or looping over it.
    ''' </summary>
    Private _CoEstimates() As EC_CoEstimates
#End Region
#Region "Properties"
    ''' <summary>
    ''' Returns Nothing on a fresh instance because its backing field has no initializer, unlike
    ''' every other string property here.
    ''' </summary>
    Public Property CaseID() As String
        Get
            Return _strCaseId
        End Get
        Set(ByVal Value As String)
            _strCaseId = Value
        End Set
    End Property
    Public Property ApplIDN() As String
        Get
            Return _strApplIDN
        End Get
        Set(ByVal Value As String)
            _strApplIDN = Value
        End Set
    End Property
    ''' <summary>
    ''' Stage, Status and ReasonId are stored without any check against a set of allowed values.
    ''' </summary>
    Public Property Stage() As String
        Get
            Return _strStage
        End Get
        Set(ByVal Value As String)
            _strStage = Value
        End Set
    End Property
    ''' <summary>
    ''' The brackets make this an escaped identifier; callers still refer to the property simply as
    ''' Status.
    ''' </summary>
    Public Property [Status]() As String
        Get
            Return _strStatus
        End Get
        Set(ByVal Value As String)
            _strStatus = Value
        End Set
    End Property
    Public Property ReasonId() As String
        Get
            Return _strReasonId
        End Get
        Set(ByVal Value As String)
            _strReasonId = Value
        End Set
    End Property
    Public Property Reminder() As String
        Get
            Return _strReminder
        End Get
        Set(ByVal Value As String)
            _strReminder = Value
        End Set
    End Property
    Public Property OGRefSche() As String
        Get
            Return _strOGRefSche
        End Get
        Set(ByVal Value As String)
            _strOGRefSche = Value
        End Set
    End Property
    Public Property OGCContact() As String
        Get
            Return _strOGCContact
        End Get
        Set(ByVal Value As String)
            _strOGCContact = Value
        End Set
    End Property
    Public Property OGCVisited() As String
        Get
            Return _strOGCVisited
        End Get
        Set(ByVal Value As String)
            _strOGCVisited = Value
        End Set
    End Property
    Public Property OGAmdSche() As String
        Get
            Return _strOGAmdSche
        End Get
        Set(ByVal Value As String)
            _strOGAmdSche = Value
        End Set
    End Property
    Public Property HA() As String
        Get
            Return _strHA
        End Get
        Set(ByVal Value As String)
            _strHA = Value
        End Set
    End Property
    Public Property GrantTypeId() As String
        Get
            Return _strGrantTypeId
        End Get
        Set(ByVal Value As String)
            _strGrantTypeId = Value
        End Set
    End Property
    Public Property OGRefNum() As String
        Get
            Return _strOGRefNum
        End Get
        Set(ByVal Value As String)
            _strOGRefNum = Value
        End Set
    End Property
    Public Property OGSimult() As String
        Get
            Return _strOGSimult
        End Get
        Set(ByVal Value As String)
            _strOGSimult = Value
        End Set
    End Property
    Public Property OGSGrantTypeId() As String
        Get
            Return _strOGSGrantTypeId
        End Get
        Set(ByVal Value As String)
            _strOGSGrantTypeId = Value
        End Set
    End Property
    Public Property OGSRefNum() As String
        Get
            Return _strOGSRefNum
        End Get
        Set(ByVal Value As String)
            _strOGSRefNum = Value
        End Set
    End Property
    Public Property ProfessionalId() As String
        Get
            Return _strProfessionalId
        End Get
        Set(ByVal Value As String)
            _strProfessionalId = Value
        End Set
    End Property
    Public Property ArchSPReq() As String
        Get
            Return _strArchSPReq
        End Get
        Set(ByVal Value As String)
            _strArchSPReq = Value
        End Set
    End Property
    Public Property ArchSPRec() As String
        Get
            Return _strArchSPRec
        End Get
        Set(ByVal Value As String)
            _strArchSPRec = Value
        End Set
    End Property
    Public Property ArchWDReq() As String
        Get
            Return _strArchWDReq
        End Get
        Set(ByVal Value As String)
            _strArchWDReq = Value
        End Set
    End Property
    Public Property ArchWDRec() As String
        Get
            Return _strArchWDRec
        End Get
        Set(ByVal Value As String)
            _strArchWDRec = Value
        End Set
    End Property
    Public Property ArchBControl() As String
        Get
            Return _strArchBControl
        End Get
        Set(ByVal Value As String)
            _strArchBControl = Value
        End Set
    End Property
    Public Property ContractorId() As String
        Get
            Return _strContractorId
        End Get
        Set(ByVal Value As String)
            _strContractorId = Value
        End Set
    End Property
    Public Property CDProof() As String
        Get
            Return _strCDProof
        End Get
        Set(ByVal Value As String)
            _strCDProof = Value
        End Set
    End Property
    Public Property CDProofReq() As String
        Get
            Return _strCDProofReq
        End Get
        Set(ByVal Value As String)
            _strCDProofReq = Value
        End Set
    End Property
    Public Property CDProofRec() As String
        Get
            Return _strCDProofRec
        End Get
        Set(ByVal Value As String)
            _strCDProofRec = Value
        End Set
    End Property
    Public Property CDLandCons() As String
        Get
            Return _strCDLandCons
        End Get
        Set(ByVal Value As String)
            _strCDLandCons = Value
        End Set
    End Property
    Public Property CDLandReq() As String
        Get
            Return _strCDLandReq
        End Get
        Set(ByVal Value As String)
            _strCDLandReq = Value
        End Set
    End Property
    Public Property CDLandRec() As String
        Get
            Return _strCDLandRec
        End Get
        Set(ByVal Value As String)
            _strCDLandRec = Value
        End Set
    End Property
    Public Property CDMortCons() As String
        Get
            Return _strCDMortCons
        End Get
        Set(ByVal Value As String)
            _strCDMortCons = Value
        End Set
    End Property
    Public Property CDMortReq() As String
        Get
            Return _strCDMortReq
        End Get
        Set(ByVal Value As String)
            _strCDMortReq = Value
        End Set
    End Property
    Public Property CDMortRec() As String
        Get
            Return _strCDMortRec
        End Get
        Set(ByVal Value As String)
            _strCDMortRec = Value
        End Set
    End Property
    Public Property AppDate() As String
        Get
            Return _strAppDate
        End Get
        Set(ByVal Value As String)
            _strAppDate = Value
        End Set
    End Property
    Public Property AppAproval() As String
        Get
            Return _strAppAproval
        End Get
        Set(ByVal Value As String)
            _strAppAproval = Value
        End Set
    End Property
    Public Property AppRevSch() As String
        Get
            Return _strAppRevSch
        End Get
        Set(ByVal Value As String)
            _strAppRevSch = Value
        End Set
    End Property
    Public Property AppSL20A() As String
        Get
            Return _strAppSL20A
        End Get
        Set(ByVal Value As String)
            _strAppSL20A = Value
        End Set
    End Property
    Public Property AppSl20B() As String
        Get
            Return _strAppSl20B
        End Get
        Set(ByVal Value As String)
            _strAppSl20B = Value
        End Set
    End Property
    Public Property AppSL20C() As String
        Get
            Return _strAppSL20C
        End Get
        Set(ByVal Value As String)
            _strAppSL20C = Value
        End Set
    End Property
    Public Property AppSL20Req() As String
        Get
            Return _strAppSL20Req
        End Get
        Set(ByVal Value As String)
            _strAppSL20Req = Value
        End Set
    End Property
    ''' <summary>
    ''' Unlike its neighbours, this property is typed Object. The setter converts the value with
    ''' CStr, so an Integer 20 is stored and read back as the String "20". CStr cannot convert
    ''' DBNull and raises InvalidCastException, so a database null must become a string before
    ''' assignment. Callers reading the result into a String variable need a conversion, because the
    ''' getter's declared type is Object.
    ''' </summary>
    Public Property AppSL20Rec() As Object
        Get
            Return _strAppSL20Rec
        End Get
        Set(ByVal Value As Object)
            ' CStr runs on every assignment, so the backing field stays a String whatever type the
            ' caller passes.
            _strAppSL20Rec = CStr(Value)
        End Set
    End Property
    Public Property AppMoney() As String
        Get
            Return _strAppMoney
        End Get
        Set(ByVal Value As String)
            _strAppMoney = Value
        End Set
    End Property
    Public Property AppMoneyDesc() As String
        Get
            Return _strAppMoneyDesc
        End Get
        Set(ByVal Value As String)
            _strAppMoneyDesc = Value
        End Set
    End Property
    Public Property AppClientPortion() As String
        Get
            Return _strAppClientPortion
        End Get
        Set(ByVal Value As String)
            _strAppClientPortion = Value
        End Set
    End Property
    Public Property AppFoldInt() As String
        Get
            Return _strAppFoldInt
        End Get
        Set(ByVal Value As String)
            _strAppFoldInt = Value
        End Set
    End Property
    Public Property AppSL21() As String
        Get
            Return _strAppSL21
        End Get
        Set(ByVal Value As String)
            _strAppSL21 = Value
        End Set
    End Property
    Public Property TA() As String
        Get
            Return _strTA
        End Get
        Set(ByVal Value As String)
            _strTA = Value
        End Set
    End Property
    Public Property SL21ConfAssig() As String
        Get
            Return _strSL21ConfAssig
        End Get
        Set(ByVal Value As String)
            _strSL21ConfAssig = Value
        End Set
    End Property
    Public Property SL21OnSite() As String
        Get
            Return _strSL21OnSite
        End Get
        Set(ByVal Value As String)
            _strSL21OnSite = Value
        End Set
    End Property
    ''' <summary>
    ''' The WC-prefixed properties from here to WCDateRec are pass-through strings like the rest.
    ''' WCOverCost and WCGrant have separate WCS counterparts, and no code here keeps a pair in
    ''' step.
    ''' </summary>
    Public Property WCFinalInv() As String
        Get
            Return _strWCFinalInv
        End Get
        Set(ByVal Value As String)
            _strWCFinalInv = Value
        End Set
    End Property
    Public Property WCNICEIC() As String
        Get
            Return _strWCNICEIC
        End Get
        Set(ByVal Value As String)
            _strWCNICEIC = Value
        End Set
    End Property
    Public Property WCHR7() As String
        Get
            Return _strWCHR7
        End Get
        Set(ByVal Value As String)
            _strWCHR7 = Value
        End Set
    End Property
    Public Property WCOtherDoc() As String
        Get
            Return _strWCOtherDoc
        End Get
        Set(ByVal Value As String)
            _strWCOtherDoc = Value
        End Set
    End Property
    Public Property WCDescDoc() As String
        Get
            Return _strWCDescDoc
        End Get
        Set(ByVal Value As String)
            _strWCDescDoc = Value
        End Set
    End Property
    Public Property WCBControl() As String
        Get
            Return _strWCBControl
        End Get
        Set(ByVal Value As String)
            _strWCBControl = Value
        End Set
    End Property
    Public Property WCCommCard() As String
        Get
            Return _strWCCommCard
        End Get
        Set(ByVal Value As String)
            _strWCCommCard = Value
        End Set
    End Property
    Public Property WCCompCard() As String
        Get
            Return _strWCCompCard
        End Get
        Set(ByVal Value As String)
            _strWCCompCard = Value
        End Set
    End Property
    Public Property WCCOS() As String
        Get
            Return _strWCCOS
        End Get
        Set(ByVal Value As String)
            _strWCCOS = Value
        End Set
    End Property
    Public Property WCCOMP() As String
        Get
            Return _strWCCOMP
        End Get
        Set(ByVal Value As String)
            _strWCCOMP = Value
        End Set
    End Property
    Public Property WCSnag() As String
        Get
            Return _strWCSnag
        End Get
        Set(ByVal Value As String)
            _strWCSnag = Value
        End Set
    End Property
    Public Property WCOverCost() As String
        Get
            Return _strWCOverCost
        End Get
        Set(ByVal Value As String)
            _strWCOverCost = Value
        End Set
    End Property
    Public Property WCGrant() As String
        Get
            Return _strWCGrant
        End Get
        Set(ByVal Value As String)
            _strWCGrant = Value
        End Set
    End Property
    Public Property WCSOverCost() As String
        Get
            Return _strWCSOverCost
        End Get
        Set(ByVal Value As String)
            _strWCSOverCost = Value
        End Set
    End Property
    Public Property WCSGrant() As String
        Get
            Return _strWCSGrant
        End Get
        Set(ByVal Value As String)
            _strWCSGrant = Value
        End Set
    End Property
    Public Property WCDateRec() As String
        Get
            Return _strWCDateRec
        End Get
        Set(ByVal Value As String)
            _strWCDateRec = Value
        End Set
    End Property
    Public Property Comments() As String
        Get
            Return _strComments
        End Get
        Set(ByVal Value As String)
            _strComments = Value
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
    Public Property AddedBy() As String
        Get
            Return _strAddedBy
        End Get
        Set(ByVal Value As String)
            _strAddedBy = Value
        End Set
    End Property
    ''' <summary>
    ''' Get and Set hand over the array reference itself, not a copy. Changing an element through
    ''' either side is therefore seen by the other, and assigning Nothing clears the list.
    ''' </summary>
    Public Property CoEstimates() As EC_CoEstimates()
        Get
            Return _CoEstimates
        End Get
        Set(ByVal Value As EC_CoEstimates())
            _CoEstimates = Value
        End Set
    End Property
    ''' <summary>
    ''' Sits apart from the other date strings but behaves the same way: the text that goes in comes
    ''' back out unchanged.
    ''' </summary>
    Public Property Cancdate() As String
        Get
            Return _strCancdate
        End Get
        Set(ByVal Value As String)
            _strCancdate = Value
        End Set
    End Property
    Public Property GrantOfficeId() As String
        Get
            Return _strGrantOfficeId
        End Get
        Set(ByVal Value As String)
            _strGrantOfficeId = Value
        End Set
    End Property
#End Region

End Class

''' <summary>
''' Holds one estimate entry; EC_Case keeps these in its CoEstimates array. This class keeps no link
''' back to its owner except the CaseID string, which nothing here checks against the owning case.
''' </summary>
Public Class EC_CoEstimates
#Region "Declaration of local variables"
    ''' <summary>
    ''' None of these fields has an initializer, so a new instance returns Nothing for every String
    ''' property and 0 for ContractorID.
    ''' </summary>
    Private _strCaseId As String
    ''' <summary>
    ''' This is an Int32, whereas EC_Case stores its contractor id as a String. Moving a value
    ''' between them means converting, for example the String "42" to the Int32 42.
    ''' </summary>
    Private _nContractorId As Int32
    Private _strName As String
    ''' <summary>
    ''' Both dates are strings, with no check that DateRec falls after DateReq.
    ''' </summary>
    Private _strDateReq As String
    Private _strDateRec As String
    ''' <summary>
    ''' Estimate kept as text, so comparing two estimates numerically means parsing them first.
    ''' </summary>
    Private _strNewEstimate As String
#End Region
#Region "Properties"
    ''' <summary>
    ''' Set only by the caller; placing an entry in an EC_Case's CoEstimates array does not fill
    ''' this in from that case.
    ''' </summary>
    Public Property CaseID() As String
        Get
            Return _strCaseId
        End Get
        Set(ByVal Value As String)
            _strCaseId = Value
        End Set
    End Property
    ''' <summary>
    ''' 0 is both the default and a storable value, so the value alone cannot show whether the id
    ''' was ever set.
    ''' </summary>
    Public Property ContractorID() As Int32
        Get
            Return _nContractorId
        End Get
        Set(ByVal Value As Int32)
            _nContractorId = Value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return _strName
        End Get
        Set(ByVal Value As String)
            _strName = Value
        End Set
    End Property
    Public Property DateReq() As String
        Get
            Return _strDateReq
        End Get
        Set(ByVal Value As String)
            _strDateReq = Value
        End Set
    End Property
    Public Property DateRec() As String
        Get
            Return _strDateRec
        End Get
        Set(ByVal Value As String)
            _strDateRec = Value
        End Set
    End Property
    Public Property NewEstimate() As String
        Get
            Return _strNewEstimate
        End Get
        Set(ByVal Value As String)
            _strNewEstimate = Value
        End Set
    End Property
#End Region
End Class
