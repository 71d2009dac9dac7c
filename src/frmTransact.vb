' Holds the state of a Windows Forms transaction screen: teller and branch context, message-header
' values, caption texts in two language sets, and layout sizes in pixels. The caller fills the
' public properties before the form is shown, and the properties only read and write the matching
' private fields. The constructor that takes a language runs designer setup, stores the language
' and creates the inquiry XmlDocument. The parameterless constructor does none of these. Dispose
' releases the designer container only when called with disposing True, then always hands over to
' the base form.
Imports System.Resources
Imports System.Xml
Imports System.ServiceModel
Imports CommonLibrary
Imports System.Drawing.Printing

Partial Public Class frmTransact
    Inherits System.Windows.Forms.Form

#Region "@@ Resource Manager Class name, Using for Multi-Language @@"
    ''' <summary>
    ''' Base name text for multi-language resources. The trailing hyphen is part of the value, so
    ''' anything appended to it follows directly after the hyphen.
    ''' </summary>
    Private Const c_ResourceManager As String = "AppCore.frmTransact-"
#End Region

#Region "@@ Global private data member @@"
    ''' <summary>
    ''' Starts at zero for each new form instance, independent of any other field.
    ''' </summary>
    Private mv_lngFeeEntry As Long = 0

    Private mv_strCustName As String
    Private mv_strDESC As String
    Private mv_strAddress As String
    Private mv_strLicense As String
    Private mv_strIDDate As String
    Private mv_strIDPlace As String
    Private mv_strBankAcct As String
    Private mv_strBankname As String
    Private mv_strBankQue As String
    Private mv_strHoldAmt As String
    Private mv_strObjectName As String
    Private mv_strTltxcd As String
    Private mv_strCreatedDate As String
    Private mv_strCreatedDate_EN As String
    Private mv_strModuleCode As String
    Private mv_strVoucherID As String
    Private mv_strLanguage As String  'Save the selecting language
    Private mv_blnOnDisplayScreen As Boolean = False    'Process display screen, set before showing and release after closed.
    Private mv_blnAcctEntry As Boolean = False
    Private mv_blnTranAdjust As Boolean = False
    Private mv_blnIsHistoryView As Boolean = False

    ''' <summary>
    ''' Starts as Nothing because neither constructor assigns it, so it must be set before any
    ''' resource lookup goes through it.
    ''' </summary>
    Private mv_ResourceManager As System.Resources.ResourceManager
    ''' <summary>
    ''' These arrays are declared without bounds, so each is Nothing until it is sized or assigned.
    ''' Check for Nothing before calling UBound or looping over them.
    ''' </summary>
    Private mv_arrObjFields() As CFieldMaster
    Private mv_arrObjFldVals() As CFieldVal
    Private mv_arrObjAccounts() As CAccountEntry
    Private mv_arrObjVAT() As CVATVoucher
    Private mv_arrObjIEFMIS() As CIEFMISEntry

    ''' <summary>
    ''' Only the language constructor creates this document, so with the parameterless constructor
    ''' it stays Nothing.
    ''' </summary>
    Private mv_xmlDocumentInquiryData As XmlDocument            'Outward Document, odd message (from Server Application)
    ''' <summary>
    ''' Read and written through the PostingDate property and starts empty rather than Nothing.
    ''' </summary>
    Private mv_strPOSTINGDATE As String = String.Empty    'Posting date using for update
    ''' <summary>
    ''' Exposed as AutoSubmitWhenExecute and is False unless the caller sets it.
    ''' </summary>
    Private mv_isAutoSubmitWhenExecute As Boolean = False

    ''' <summary>
    ''' Exposed as MessageData. Unlike DefaultValue below, it starts as Nothing, so a check for
    ''' empty text alone does not cover the unset case.
    ''' </summary>
    Private mv_strXmlMessageData As String              'Inward Document, contains message data
    Private mv_strDefaultValue As String = String.Empty      'Contains list of value placed in the query/entry screen
    '+---------------------------------------------------
    Private mv_strLocalObject As String
    ''' <summary>
    ''' Context fields are filled through the BranchId, TellerId, GroupCareBy, TellerType, IpAddress
    ''' and WsName properties and are Nothing until then.
    ''' </summary>
    Private mv_strBranchId As String
    Private mv_strTellerId As String
    Private mv_strGroup As String
    Private mv_strTellerType As String
    Private mv_strIpAddress As String
    Private mv_strWsName As String
    '-- MESSAGE HEADER --
    Private mv_strBusDate As String = String.Empty
    ''' <summary>
    ''' The TXDESC property reads and writes mv_strDESC, not this field, so setting TXDESC leaves
    ''' this value empty.
    ''' </summary>
    Private mv_strTxDesc As String = String.Empty
    Private mv_strTxBusDate As String = String.Empty
    Private mv_strTxDate As String = String.Empty
    Private mv_strTxNum As String = String.Empty
    '------------------------------
    '------------------------------------------------------------------
    Private mv_isAutoClosedWhenOK As Boolean = False
    Private mv_isCancelClick As Boolean = False
    Private mv_isAdjust As Boolean = False
    Private mv_isBackDate As Boolean = False
    ''' <summary>
    ''' Unlike the neighbouring flags, this one starts True.
    ''' </summary>
    Private mv_isEnableBackDate As Boolean = True

    '-- String for default value if from other screen (XMessageData) pass values --
    Private mv_strMsgAccount As String

    ''' <summary>
    ''' Public fields rather than properties, so other code can assign these forms directly; each is
    ''' Nothing until assigned.
    ''' </summary>
    Public mv_frmSearchScreen As frmSearch

    ''' <summary>
    ''' Three separate frmMaster references of the same type, so each can hold its own instance
    ''' independently.
    ''' </summary>
    Public mv_frmCFMAST As frmMaster
    Public mv_frmCFAUTH As frmMaster
    Public mv_frmCFRELATION As frmMaster

    '-- Using for get the data from search screen --
    Private mv_retREFFIELD As String
    ''' <summary>
    ''' Return values for the search screen; each starts as Nothing, not empty text.
    ''' </summary>
    Private mv_retROLETYPE As String
    Private mv_retCUSTID As String
    Private mv_retCUSTNAME As String
    Private mv_retIDNUMBER As String
    Private mv_retIDDATE As String
    Private mv_retIDPLACE As String
    Private mv_retADDRESS As String
    '-- End of retrieved data --
    Private mv_strCCYCD As String

    Private mv_strOrgRequestMessage As String

    ''' <summary>
    ''' Starts empty rather than Nothing, so string operations on it work before anything is stored.
    ''' </summary>
    Private mv_strListOfTXFeeCode As String = String.Empty
#End Region

#Region "@@ Global constants @@"
    ''' <summary>
    ''' Layout sizes in pixels. LABEL_HELPER_TOP (420) lies below PANEL_TOP plus PANEL_HEIGHT (54 +
    ''' 300 = 354).
    ''' </summary>
    Private Const CONTROL_TOP As Integer = 10
    Private Const CONTROL_LEFT As Integer = 10
    Private Const CONTROL_GAP As Integer = 2
    Private Const CONTROL_HEIGHT As Integer = 23
    Private Const LBLCAPTION_WIDTH As Integer = 150
    Private Const ALL_WIDTH As Integer = 900
    Private Const WIDTH_PERCHAR As Integer = 15
    Private Const PANEL_TOP As Integer = 54
    Private Const PANEL_HEIGHT As Integer = 300
    Private Const TABS_TOP As Integer = 10
    Private Const TABS_HEIGHT As Integer = 140
    Private Const LABEL_HELPER_TOP As Integer = 420
    '----------------------------------------------------------
    Private Const PREFIXED_FLDNAME_FEECODE As String = "$FEECD"
    ''' <summary>
    ''' Name prefixes for the data box, description label and caption label controls.
    ''' </summary>
    Private Const PREFIXED_MSKDATA As String = "mskData"
    Private Const PREFIXED_LBLDESC As String = "lblDesc"
    Private Const PREFIXED_LBLCAP As String = "lblCaption"
    '----------------------------------------------------------
    Private Const POS_FLDNAME As Integer = 1
    Private Const POS_FLDTYPE As Integer = 3
    Private Const POS_PRINTINFO As Integer = 4
    Private Const POS_LOOKUP As Integer = 14
    Private Const POS_SQLLIST As Integer = 15

    ''' <summary>
    ''' A button width plus the gap gives 80 + 7 = 87 pixels between the left edges of buttons
    ''' placed side by side.
    ''' </summary>
    Private Const BTN_GAP As Integer = 7
    Private Const BTN_WIDTH As Integer = 80
    Private Const BTN_ROOT_LEFT As Integer = 550

    'For Account Entry data grid Column Caption
    Private Const ACCOUNTENTRY_EN As String = "Account entries"
    ''' <summary>
    ''' VAT voucher and fixed-asset captions have no _VN counterpart, so they show in English in
    ''' either language.
    ''' </summary>
    Private Const VATVOUCHER_EN As String = "VAT voucher"
    Private Const FIXEDASSEST_EN As String = "Fixed Assest"
    Private Const SUBTXNO_EN As String = "No"
    Private Const CCYCD_EN As String = "Currency"
    Private Const DORC_EN As String = "Debit/Credit"
    Private Const ACCOUNT_EN As String = "Account"
    Private Const AMOUNT_EN As String = "Amount"
    Private Const DRAMT_EN As String = "Debit"
    Private Const CRAMT_EN As String = "Credit"

    ''' <summary>
    ''' Second-language counterparts of the _EN grid captions above, paired by the part of the name
    ''' before the suffix.
    ''' </summary>
    Private Const ACCOUNTENTRY_VN As String = "Háº¡ch toÃ¡n"
    Private Const SUBTXNO_VN As String = "STT"
    Private Const CCYCD_VN As String = "Loáº¡i tiá»?n"
    Private Const DORC_VN As String = "Ná»£/CÃ³"
    ''' <summary>
    ''' Built by concatenation around ChrW(160), a non-breaking space. This is allowed in a Const
    ''' because ChrW with a constant argument is a constant expression.
    ''' </summary>
    Private Const ACCOUNT_VN As String = "TÃ" & ChrW(160) & "i khoáº£n"
    Private Const AMOUNT_VN As String = "Sá»‘ tiá»?n"
    Private Const DRAMT_VN As String = "Ná»£"
    Private Const CRAMT_VN As String = "CÃ³"

    'Fee Details
    Private Const FEEDETAIL_EN As String = "Fee details"
    Private Const FEECD_EN As String = "Fee code"
    Private Const FEENAME_EN As String = "Fee name"
    Private Const FORP_EN As String = "Fee type"
    Private Const GLACCTNO_EN As String = "Fee Account"
    Private Const FEEAMT_EN As String = "Fee amount"
    Private Const MINVAL_EN As String = "Min amount"
    Private Const VATRATE_EN As String = "VAT rate"
    Private Const MAXVAL_EN As String = "Max amount"
    Private Const FEERATE_EN As String = "Fee rate"

    ''' <summary>
    ''' Every _VN fee-detail caption holds the same English text as its _EN partner, so fee details
    ''' read identically in both languages.
    ''' </summary>
    Private Const FEEDETAIL_VN As String = "Fee details"
    Private Const FEECD_VN As String = "Fee code"
    Private Const FEENAME_VN As String = "Fee name"
    Private Const FORP_VN As String = "Fee type"
    Private Const GLACCTNO_VN As String = "Fee Account"
    Private Const FEEAMT_VN As String = "Fee amount"
    Private Const MAXVAL_VN As String = "Max amount"
    Private Const VATRATE_VN As String = "VAT rate"
    Private Const MINVAL_VN As String = "Min amount"
    Private Const FEERATE_VN As String = "Fee rate"

#End Region

#Region "@@ Print Control @@"
    ''' <summary>
    ''' Dim at class level makes these Private fields, and each starts as Nothing.
    ''' </summary>
    Dim BranchName As String
    Dim BranchAddress As String
    Dim BranchPhoneFax As String
    Dim ReportTitle As String
    Dim HEADOFFICE As String
    Dim DEALINGCUSTODYCD As String
#End Region

    ''' <summary>
    ''' Reference sizes in pixels. The base panel width is 16 less than the base form width (800 -
    ''' 16 = 784).
    ''' </summary>
    Const BASED_SCREEN_WIDTH As Integer = 800
    Const BASED_SCREEN_HEIGHT As Integer = 600
    Const BASED_FORM_WIDTH As Integer = 800
    Const BASED_FORM_HEIGHT As Integer = 464
    Const BASED_PANEL_WIDTH As Integer = 784

    ''' <summary>
    ''' Scaling factors start at 1, so a size multiplied by them is unchanged; for example, 800 × 1
    ''' = 800.
    ''' </summary>
    Dim mv_dblWindowSizeXRatio As Double = 1
    Dim mv_dblWindowSizeRatio_X As Double = 1
#Region "Status bar"
    ''' <summary>
    ''' Declared WithEvents, so Handles clauses can bind to its events once an instance is assigned.
    ''' </summary>
    Friend WithEvents stbMain As System.Windows.Forms.StatusBar
#End Region
    ''' <summary>
    ''' Vertical counterpart of the two X ratio fields above; it also starts at 1.
    ''' </summary>
    Dim mv_dblWindowSizeRatio_Y As Double = 1

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblTransCode As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCANCEL As System.Windows.Forms.Button
    Friend WithEvents lblTransCaption As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents btnAdjust As System.Windows.Forms.Button
    Friend WithEvents btnEntries As System.Windows.Forms.Button
    Friend WithEvents lblHelper As System.Windows.Forms.Label
    Friend WithEvents pnTransDetail As System.Windows.Forms.Panel
    Friend WithEvents tabTransact As System.Windows.Forms.TabControl
    Friend WithEvents tabAccountEntry As System.Windows.Forms.TabPage
    Friend WithEvents btnReject As System.Windows.Forms.Button
    Friend WithEvents btnApprove As System.Windows.Forms.Button
    Friend WithEvents dtpValidateField As System.Windows.Forms.DateTimePicker
    Friend WithEvents tabVATVoucher As System.Windows.Forms.TabPage
    Friend WithEvents btnRefuse As System.Windows.Forms.Button
    Friend WithEvents TabFEEDetails As System.Windows.Forms.TabPage
    ''' <summary>
    ''' Public instead of Friend like the other controls, so code outside this assembly can reach
    ''' the transaction code box.
    ''' </summary>
    Public WithEvents mskTransCode As AppCore.FlexMaskEditBox
    Friend WithEvents btnVoucher As System.Windows.Forms.Button
    ''' <summary>
    ''' Separate from mv_strXmlMessageData, which MessageData exposes; no property reads or writes
    ''' this field.
    ''' </summary>
    Private mv_strXMLMessage As String

#Region "@@ Form property PUBLIC @@"
    Public Property VoucherID() As String
        Get
            Return mv_strVoucherID
        End Get
        Set(ByVal Value As String)
            mv_strVoucherID = Value
        End Set
    End Property

    Public Property AutoSubmitWhenExecute() As Boolean
        Get
            Return mv_isAutoSubmitWhenExecute
        End Get
        Set(ByVal pv_isAutoSubmitWhenExecute As Boolean)
            mv_isAutoSubmitWhenExecute = pv_isAutoSubmitWhenExecute
        End Set
    End Property

    Public Property CancelClick() As Boolean
        Get
            Return mv_isCancelClick
        End Get
        Set(ByVal pv_isCancelClick As Boolean)
            mv_isCancelClick = pv_isCancelClick
        End Set
    End Property

    Public Property AutoClosedWhenOK() As Boolean
        Get
            Return mv_isAutoClosedWhenOK
        End Get
        Set(ByVal pv_isAutoClosedWhenOK As Boolean)
            mv_isAutoClosedWhenOK = pv_isAutoClosedWhenOK
        End Set
    End Property

    Public Property TellerType() As String
        Get
            Return mv_strTellerType
        End Get
        Set(ByVal pv_strTellerType As String)
            mv_strTellerType = pv_strTellerType
        End Set
    End Property

    ''' <summary>
    ''' Maps to mv_strDESC, not mv_strTxDesc, despite the name.
    ''' </summary>
    Public Property TXDESC() As String
        Get
            Return mv_strDESC
        End Get
        Set(ByVal pv_DESC As String)
            mv_strDESC = pv_DESC
        End Set
    End Property

    ''' <summary>
    ''' Starts as empty text because its field is initialised to String.Empty.
    ''' </summary>
    Public Property DefaultValue() As String
        Get
            Return mv_strDefaultValue
        End Get
        Set(ByVal pv_strDefaultValue As String)
            mv_strDefaultValue = pv_strDefaultValue
        End Set
    End Property

    Public Property BusDate() As String
        Get
            Return mv_strBusDate
        End Get
        Set(ByVal pv_strBusDate As String)
            mv_strBusDate = pv_strBusDate
        End Set
    End Property

    Public Property PostingDate() As String
        Get
            Return mv_strPOSTINGDATE
        End Get
        Set(ByVal posting_date As String)
            mv_strPOSTINGDATE = posting_date
        End Set
    End Property

    Public Property TxDate() As String
        Get
            Return mv_strTxDate
        End Get
        Set(ByVal pv_strTxDate As String)
            mv_strTxDate = pv_strTxDate
        End Set
    End Property

    Public Property TxNum() As String
        Get
            Return mv_strTxNum
        End Get
        Set(ByVal pv_strTxNum As String)
            mv_strTxNum = pv_strTxNum
        End Set
    End Property

    Public Property MessageData() As String
        Get
            Return mv_strXmlMessageData
        End Get
        Set(ByVal pv_MessageData As String)
            mv_strXmlMessageData = pv_MessageData
        End Set
    End Property

    Public Property IpAddress() As String
        Get
            Return mv_strIpAddress
        End Get
        Set(ByVal pv_strIpAddress As String)
            mv_strIpAddress = pv_strIpAddress
        End Set
    End Property

    Public Property WsName() As String
        Get
            Return mv_strWsName
        End Get
        Set(ByVal ws_name As String)
            mv_strWsName = ws_name
        End Set
    End Property

    Public Property ModuleCode() As String
        Get
            Return mv_strModuleCode
        End Get
        Set(ByVal pv_strModuleCode As String)
            mv_strModuleCode = pv_strModuleCode
        End Set
    End Property

    Public Property ObjectName() As String
        Get
            Return mv_strObjectName
        End Get
        Set(ByVal object_name As String)
            mv_strObjectName = object_name
        End Set
    End Property

    Public Property BranchId() As String
        Get
            Return mv_strBranchId
        End Get
        Set(ByVal branch As String)
            mv_strBranchId = branch
        End Set
    End Property

    Public Property TellerId() As String
        Get
            Return mv_strTellerId
        End Get
        Set(ByVal teller As String)
            mv_strTellerId = teller
        End Set
    End Property

    ''' <summary>
    ''' Stores into mv_strGroup, so the property name and the field name differ.
    ''' </summary>
    Public Property GroupCareBy() As String
        Get
            Return mv_strGroup
        End Get
        Set(ByVal group As String)
            mv_strGroup = group
        End Set
    End Property

    Public Property LocalObject() As String
        Get
            Return mv_strLocalObject
        End Get
        Set(ByVal localobj As String)
            mv_strLocalObject = localobj
        End Set
    End Property

    ''' <summary>
    ''' The language constructor also writes this field, so a later set through this property
    ''' replaces the constructor value.
    ''' </summary>
    Public Property UserLanguage() As String
        Get
            Return mv_strLanguage
        End Get
        Set(ByVal language As String)
            mv_strLanguage = language
        End Set
    End Property

    Public Property Tltxcd() As String
        Get
            Return mv_strTltxcd
        End Get
        Set(ByVal pv_strTltxcd As String)
            mv_strTltxcd = pv_strTltxcd
        End Set
    End Property

    Public Property IsHistoryView() As Boolean
        Get
            Return mv_blnIsHistoryView
        End Get
        Set(ByVal pv_blnIsHistoryView As Boolean)
            mv_blnIsHistoryView = pv_blnIsHistoryView
        End Set
    End Property

    Public Property CreatedDate() As String
        Get
            Return mv_strCreatedDate
        End Get
        Set(ByVal pv_strCreatedDate As String)
            mv_strCreatedDate = pv_strCreatedDate
        End Set
    End Property

    Public Property CreatedDate_En() As String
        Get
            Return mv_strCreatedDate_EN
        End Get
        Set(ByVal value As String)
            mv_strCreatedDate_EN = value
        End Set
    End Property
#End Region

#Region "@@ Init Form()  @@"
    ''' <summary>
    ''' Calls only the base constructor, skipping InitializeComponent, so the WithEvents controls
    ''' and the inquiry XmlDocument all remain Nothing.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Designer setup runs first, so the controls exist before the language is stored and the
    ''' inquiry document is created.
    ''' </summary>
    Public Sub New(ByVal pv_strLanguage As String)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        'Get the current UI language
        mv_strLanguage = pv_strLanguage
        mv_xmlDocumentInquiryData = New XmlDocument
    End Sub

    ''' <summary>
    ''' Disposes the component container only on an explicit dispose (disposing True). The base form
    ''' is disposed in both cases, after the container.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
#End Region

End Class
