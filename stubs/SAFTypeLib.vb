' Stand-in for the host framework's type library (the host is not to be had): the interfaces and
' enums that the business objects call, no more. Enum names that play one role share one value.
Imports System.Runtime.CompilerServices

Namespace SAFTypeLibNET

  Public Interface ISAFObject
    ReadOnly Property IsValid() As Boolean
    Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object
    ReadOnly Property SAFType() As String
    Function Init() As Boolean
    Function AddNew() As Boolean
    Function Update() As Boolean
    Function CancelUpdate() As Boolean
    Function Delete() As Boolean
    Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean
    Function FirstRec() As Boolean
    Function LastRec() As Boolean
    Function PrevRec() As Boolean
    Function NextRec() As Boolean
    ReadOnly Property Count() As Integer
    Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean
    Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFNEXT) As Boolean
    Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean
    ReadOnly Property LinkProperty() As ISAFProperty
    Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object
    ReadOnly Property Fields() As ISAFFields
    Property Field(ByVal pIndex As String) As Object
    Property Order() As String
    Property Filter() As String
    Property Query() As String
    ReadOnly Property BOF() As Boolean
    ReadOnly Property EOF() As Boolean
    Property Bookmark() As Object
    Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object
    Property Tag() As Object
    Property SAFConnect() As ISAFConnect
    Property Parent() As ISAFObject
  End Interface

  ''' <summary>Set by value (the COM Let form); the six classes call these for plain values.</summary>
  Public Module ISAFObjectLetExtensions
    <Extension()>
    Public Sub let_Field(ByVal obj As ISAFObject, ByVal name As String, ByVal value As Object)
      obj.Field(name) = value
    End Sub

    <Extension()>
    Public Sub let_Attributes(ByVal obj As ISAFObject, ByVal index As ISAFObjectAttributeEnum, ByVal value As Object)
      obj.Attributes(index) = value
    End Sub
  End Module

  Public Interface ISAFConnect
    ReadOnly Property Parent() As ISAFServer
    Function GetISAFObjectImpl() As ISAFObject
    Function GetOption(ByVal userID As Integer, ByVal category As String, ByVal name As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal refresh As Boolean = False) As Object
    Function GetUserOption(ByVal userID As Integer, ByVal category As String, ByVal name As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal refresh As Boolean = False) As Object
    Function GetAudit(ByVal userID As Integer, ByVal kind As String, ByVal safType As String, Optional ByVal recordID As Integer = 0, Optional ByVal defaultLevel As Integer = 0) As Integer
    Sub WriteLog(ByVal action As LogActionEnum, ByVal safType As String, ByVal recordID As Object, ByVal description As String, ByVal code As String, Optional ByVal logDate As Integer = 0)
    Sub ExecuteSQL(ByVal sql As String, Optional ByVal mode As SQLExecuteEnum = SQLExecuteEnum.SQLEXECUTE)
    Function Execute(ByVal name As String, ByVal params As SAFParamsTypeLib.ISAFParams) As Object
    ReadOnly Property Attributes(ByVal index As ISAFConnectAttributeEnum) As Object
    ReadOnly Property UserID() As Integer
  End Interface

  ''' <summary>The server behind ISAFConnect.Parent.</summary>
  Public Interface ISAFServer
    Function Translate(ByVal key As String, Optional ByVal dictionary As SAFLanguageEnum = SAFLanguageEnum.SAFDefaultLanguage, Optional ByVal scope As SAFLanguageEnum = SAFLanguageEnum.SAFDefaultLanguage) As String
    Function InitObject(ByVal source As String, Optional ByVal fields As String = "", Optional ByVal filter As String = "", Optional ByVal order As String = "", Optional ByVal kind As SAFRecordSetType = SAFRecordSetType.SAFDynaset) As ISAFObject
    Function newISAFParams() As SAFParamsTypeLib.ISAFParams
    Function NewObject(ByVal safType As String) As ISAFObject
  End Interface

  Public Interface ISAFFields
    Inherits IEnumerable
    Sub Clear()
    Function newField() As ISAFField
    Sub Add(ByVal field As ISAFField)
  End Interface

  Public Interface ISAFField
    Property Name() As String
    Property FType() As SAFDataType
    Property Size() As Integer
    Property Attributes(ByVal index As ISAFFieldAttributeEnum) As Boolean
    Property IndexType() As IndexTypeEnum
    Property DefaultValue() As Object
    Property LinkObject() As String
    Property LinkAttributes() As LinkAttributeEnum
    Property LinkQuery() As String
    ReadOnly Property LinkProperty() As ISAFProperty
  End Interface

  Public Interface ISAFProperty
    Property Name() As String
    Property Value() As Object
  End Interface

  Public Interface ISAFCallback
    Function Notify(ByVal id As Integer, ByVal kind As enuSAFNotifies, ByVal text As String, ByVal value As Object) As Boolean
    Function MsgBox(ByVal id As Integer, ByVal text As String, ByVal style As SAFMsgBoxStyle, ByVal title As String, ByVal helpFile As String, ByVal helpContext As Integer) As Integer
  End Interface

  Public Enum SAFFindDirectionEnum
    SAF_DIR_NEXT = 0
    SAFNEXT = 0
    SAFFindDown = 0
    SAFFindNext = 0
    kSAFFindFirst = 0
  End Enum

  Public Enum ISAFObjectAttributeEnum
    SAF_ATTR_ERROR_DESCRIPTION = 1
    SAFERRORDESCRIPTION = 1
    Validation = 1
    OBJECTATTRMESSAGE = 1
    kSAFAttErrorDescription = 1
    SAFObjectErrorDescription = 1
    SAF_ATTR_VALID = 2
    OBJECTATTRINEDITION = 2
    kSAFAttNotifyProgress = 2
    SAFObjectErrorCode = 2
    SAF_ATTR_CREATE_PARAMS = 3
    SAFALLINDEXES = 3
    IndexDefinition = 3
    OBJECTATTRCLUSTERKEY = 3
    kSAFAttClusteredField = 3
    SAFObjectDefaultParams = 3
    SAF_ATTR_LINKINFO = 4
    SAFNEEDRELATIONSHIPS = 4
    LinkList = 4
    OBJECTATTRMIRRORLINKS = 4
    kSAFAttUniqueIndexes = 4
    SAFObjectMembers = 4
    SAF_ATTR_CACHE = 5
    SAF_ATTR_EOF
    SAF_ATTR_VERSION
    SAFLOADONDEMAND
    SAFMDIINTERFACE
    SAFSHORTNAME
    SAFCOMPONENTVERSION
    Audit
    ShowOnReport
    NoInsert
    NoDelete
    NodeType
    xIgnoreDataChain
    ISSIMPLELINKEDFIELD
    OBJECTATTRINTEGRITY
    OBJECTATTRDELETEEDITION
    OBJECTATTRLOGMODE
    kSAFAttGroupObject
    kSAFAttSys2XMLData
    kSAFAttErrorID
    kSAFAttObjUseParentConnect
    SAFObjectAudit
    SAFObjectChanged
    SAFObjectMinSafVersion
    SAFObjectTransPath
    SAF_ATTR_HIDDEN_DATA = 256
    SAF_ATTR_CONVERT_VALUE = 512
    SAF_ATTR_CHECK_VALUE = 1024
  End Enum

  Public Enum IndexTypeEnum
    SAFINDEX = 1
    Indexed = 1
    kSAFIndSecondary = 1
    SAFIndexControl = 1
    SAF_INDEX_PRIMARY = 2
    SAFPRIMARY = 2
    Clustered = 2
    kSAFIndPrimary = 2
    SAFIndexPrimary = 2
    SAF_INDEX_SECONDARY = 3
    SAFUNIQUE = 3
    Unique = 3
    kSAFIndCascadeUniqueIndex = 3
    SAFIndexUnique = 3
  End Enum

  Public Enum SAFDataType
    SAF_TYPE_INT = 1
    SAFLONG = 1
    [Integer] = 1
    ftInteger = 1
    kSAFLong = 1
    SAFDTInteger = 1
    SAF_TYPE_SERIAL = 2
    SAFINTEGER = 2
    [Long] = 2
    ftLong = 2
    kSAFInteger = 2
    SAFDTLong = 2
    SAF_TYPE_CHAR = 3
    SAFSTRING = 3
    [String] = 3
    ftChar = 3
    KSAFChar = 3
    SAFDTChar = 3
    ftText = 4
    SAF_TYPE_DATETIME = 5
    SAFDATETIME = 5
    time = 5
    ftDateTime = 5
    KSAFDateTime = 5
    SAFDTDateTime = 5
    SAFBOOLEAN = 6
    [Boolean] = 6
    SAFDTBoolean = 6
    SAFDTDouble = 7
    KSAFCurrency = 8
    SAFDTVariant = 9
    SAF_TYPE_OBJECT = 10
    SAFOBJECT = 10
    [Object] = 10
    ftLinked = 10
    kSAFObject = 10
    SAFDTDataSet = 10
  End Enum

  Public Enum ISAFFieldAttributeEnum
    SAF_ATTR_NOT_NULL = 1
    SAF_ATTR_NO_UPDATE
    SAF_ATTR_PRIVATE
    SAF_ATTR_SEARCHABLE
    SAF_ATTR_TRANSLATE
    SAFAUTOINCREMENT
    SAFSYSTEMFIELD
    SAFREQUIRED
    SAFVIRTUALFIELD
    SAFVOLATILE
    PrimaryKey
    NoUpdate
    Translation
    GlobalSearch
    Dimension
    ISROWIDFIELD
    ISSYSTEMFIELD
    HASDEFAULT
    MANDATORY
    kSAFAttFieldClustered
    kSAFAttFieldUniqueIndex
    kSAFAttFieldSysField
    kSAFAttFieldIsLabel
    kSAFAttFieldUpdate
    SAFFieldPrimaryKey
    SAFFieldSavedInDB
    SAFFieldSystem
    SAFFieldNoGridVisible
    SAFFieldRequired
  End Enum

  Public Enum LinkAttributeEnum
    SAF_LINK_ATTR_MASTER = 1
    SAF_LINK_ATTR_MASTERSAVE = 2
    SAF_LINK_ATTR_UPDATERELATION = 4
    SAFHOLDMEMBER = 8
    SAFMULTIMEMBER = 16
    LinkPropertyQuery = 32
    LinkQueryParam = 64
    LinkCollection = 128
    LinkAggregate = 256
    kSAFLinkAttTypeMandatory = 512
    kSAFLinkAttParamQuery = 1024
    SAFLinkSaveWithParent = 2048
    SAFLinkSaveAndClear = 4096
    SAFLinkOneToN = 8192
    SAFLinkOneToNByParentID = 16384
    SAFLinkOneToOneByID = 32768
  End Enum

  Public Enum SAFLanguageEnum
    SAFDefaultLanguage = 0
    SAFLanguageEstonian = 1
    LANG1 = 10
    LANG2
    SAFServerLanguage
    SAFUserLanguage
    SAFErrorMessagesLanguage
    kSAFLanguageDicType
    kSAFLanguageDicScope
  End Enum

  Public Enum SAFRecordSetType
    SAF_RS_FORWARDONLY = 1
    SAF_RS_STATIC
    SAFAggregate
    SAFSnapshot
    SAFDynaset
    SAFAddRowSet
  End Enum

  Public Enum LogActionEnum
    LOGREGISTER = 1
    A_UpdateObject = 2
    LOGUPDATE = 2
    SAFLogUpdate = 2
  End Enum

  Public Enum SAFSysAuditLevel
    AllOperations = 4
  End Enum

  Public Enum LogTypeEnum
    LOGALLMSGS = 4
    LOGADVANCED = 4
  End Enum

  Public Enum SAFAuditEnum
    SAFAuditFull = 4
  End Enum

  Public Enum SAFSysFlagEnum
    SAFSysDirtyRegister = 256
  End Enum

  Public Enum SQLExecuteEnum
    SQLEXECUTE = 0
    SQLEXECUTESILENT
    SQLExecuteNoOutput
    SQLExecuteNoTransaction
    SQLExecuteWithoutRegister
  End Enum

  Public Enum enuSAFNotifies
    SAFNotifyBeginProcess = 1
    SAFNotifyNextStep
  End Enum

  Public Enum SAFMsgBoxStyle
    SAFMbOK = 0
  End Enum

  Public Enum ISAFConnectAttributeEnum
    SAFConnectLanguage = 1
  End Enum

  Public Enum SAFNodeTypeEnum
    nodeTypeTeam = 1
  End Enum

End Namespace
