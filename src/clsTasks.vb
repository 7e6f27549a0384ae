' Shared enums for child maintenance rights, collection kinds, sort order and ownership filters,
' plus contracts for configuration forms, connection back ends, connection settings, step
' sub-steps and general configuration items. Most connection and item operations are asynchronous
' and report success as a Boolean task. Table operations take the table object, and translation
' operations take the migration plus an import mode.
Imports System.Threading.Tasks
''' <summary>
''' States whether a node's children may be added, removed, both, or neither.
''' </summary>
Public Enum EnumChildrenMaintenance
    NoMaintenance
    CanAdd
    CanAddAndRemove
    CanRemove
End Enum
Public Enum EnumCollectType
    SDObjectsByStatus
    SDObjectsByPartition
    SDObjectInputParameters
    SDObjectOutputParameters
    SDObjectMessages
    SDObjectStatus
    SDScript
    Log
    SDAttachment
    SDAuthorizations
    SDObjectReferences
End Enum
Public Enum EnumOrderBy
    ByName
    ByLastModified
    ByLastModifiedDescending
End Enum
Public Enum EnumOwnedByType
    All
    Mine
    NotMine
    MyTeam
    NotMyTeam
    List
End Enum
''' <summary>
''' DXDisplay takes the item to show and reports its outcome asynchronously; CheckLock here takes no
''' arguments, unlike the shared helper that takes a form and an item.
''' </summary>
Public Interface _VS_ConfigForm_Interface
    Function DXDisplay(p_MyBL As _BL_GENERICITem_BaseClass) As Task(Of Boolean)
    Sub DXClose()
    Sub CheckLock()
End Interface
Public Interface _BLCI_Connection_Interface
    Enum EnumExpressionType
        Translation
        Filter
        Condition
        Join
    End Enum
    Function BringDBOnline() As Task(Of Boolean)
    Function TakeDBOffline() As Task(Of Boolean)
    Function CreateDB() As Task(Of Boolean)
    Function DBGarbageCollection() As Task(Of Boolean)
    ''' <summary>
    ''' The cancellation token lets a long table save be stopped.
    ''' </summary>
    Function SaveIntTable(DXTable As _BLT_Table_BaseClass, p_DataTable As DataTable, CT As Threading.CancellationToken) As Task(Of Boolean)
    Function GetEmptyDataTable(DXTABLE As _BLT_Table_BaseClass) As Task(Of DataTable)
    Function CreateIntTable(DXTable As _BLT_Table_BaseClass, FieldsIncludedInDataOnly As Boolean) As Task(Of Boolean)
    Function DeleteIntTable(DXTable As _BLT_Table_BaseClass) As Task(Of Boolean)
    Function CheckIntTable(DXTable As _BLT_Table_BaseClass) As Task(Of Boolean)
    Function RenameIntTable(DXTable As _BLT_Table_BaseClass, OldName As String) As Task(Of Boolean)
    ''' <summary>
    ''' The two GetIntTable overloads differ in their parameters: the one with an import mode
    ''' returns a DataTable, and the other returns a String.
    ''' </summary>
    Function GetIntTable(DXTable As _BLT_Table_BaseClass) As Task(Of String)
    Function GetIntTable(DXTable As _BLT_Table_BaseClass, p_mode As _BLT_Table_BaseClass.EnumImportMode) As Task(Of DataTable)
    Function ExecuteTranslation(p_migration As BLS_Migration, p_mode As _BLT_Table_BaseClass.EnumImportMode) As Task(Of DataTable)

    ''' <summary>
    ''' Unlike most members here, this is synchronous; ByRef lets an implementation rewrite the
    ''' caller's expression text while also returning a String result.
    ''' </summary>
    Function CheckExpression(DXObject As _BL_GENERICITem_BaseClass, ByRef p_Expression As String, ExpressionType As EnumExpressionType) As String
    Function BuildSQL(p_Migration As BLS_Migration, p_mode As _BLT_Table_BaseClass.EnumImportMode) As String
    Function TranslationsCheckOnly(p_migration As BLS_Migration) As Task(Of Boolean)
    ''' <summary>
    ''' The nullable Boolean lets a result carry a third, empty state besides true and false.
    ''' </summary>
    Function GetControlCondition(DXO As _BL_GENERICITem_BaseClass, Condition As String) As Task(Of Boolean?)


    Function GetSingleValueFromDB(DXO As _BL_GenericItem_Interface, SQL As String) As Task(Of String)

End Interface
''' <summary>
''' Adds connection settings on top of every member of the generic item contract.
''' </summary>
Public Interface _BLC_Connection_Interface
    Inherits _BL_GenericItem_Interface

    ReadOnly Property UserDisplayGeneratedFinalPath As String
    Property ReadOnlyConnection As Boolean
    Property Required As Boolean
    Property Visible As Boolean
    Property RunTimeParameterValue As String
    ''' <summary>
    ''' Connect is synchronous, and its connection string override is optional.
    ''' </summary>
    Function Connect(ConnectToServerOnly As Boolean, Optional ConnStringOverride As String = "") As Boolean
End Interface
Public Interface _BLS_StepType_Interface
    Enum EnumSubStep
        All
        MigrationTranslationOnly
        LoopOverride
    End Enum
End Interface
''' <summary>
''' General Configuration Items, including Folders, Connectors, Projects, Processes, 
''' </summary>
''' <remarks></remarks>
Public Interface _BL_GenericItem_Interface
    Enum DXResetOptions
        Initialize
        CreateWithNoData
        ResetStatusOnly
    End Enum

    ReadOnly Property TypeGroup As String
    ReadOnly Property TypeName As String
    ReadOnly Property Version As String
    ReadOnly Property IconName As Image
    Function GetIconImage() As Image

    Property ConfigLastChanged As Date
    Property MyScript As BL_Project
    ReadOnly Property MyLocalProcess As C_DXSTATUS_Project
    Property DXstatus As C_DXSTATUS_BaseClass
    Property Documentation As String
    Property ObjectName As String
    ReadOnly Property ObjectPath As String
    Property DXParents As List(Of _BL_GENERICITem_BaseClass)
    ReadOnly Property VerboseObjectName As String
    ''' <summary>
    ''' ToString is declared again so that it is part of the contract and can be called through the
    ''' interface type.
    ''' </summary>
    Function ToString() As String
    Sub SerializationFollowUp(Scenario As BL_Project.EnumScenario, SerializationType As BL_Project.SerializationType)
    ''' <summary>
    ''' Runs a plain check by default; passing True asks for the deep check.
    ''' </summary>
    Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
    Function Delete(CT As Threading.CancellationToken) As Task(Of Boolean)
    Function Rename(NewName As String) As Task(Of Boolean)
End Interface
