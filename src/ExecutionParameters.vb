''' <summary>
''' Carries a run's settings as plain read-write properties, beside fixed string constants and an
''' enum of application modes; it holds only data, with no logic.
''' </summary>
Public Class ExecutionParameters

    Public Const Const_ArgExecutingSSObjectKeyString = "ExecutingSSObjectKey"
    Public Const Const_ArgCustomerSSObjectKeyString = "CustomerSSObjectKey"
    Public Const Const_ArgBackGround As String = "Background"
    Public Const Const_ArgAWSExecutionInfo As String = "Info"
    Public Const Const_ArgLocalScriptPath As String = "LocalScript"
    Public Const Const_ArgFRG8 As String = "FRG8"

    Public Property CustomerSSObjectKeyString As String

    Public Property ExecutingSSObjectKeyString As String

    Public Property ExecutorInfo As String

    ''' <summary>
    ''' Defaults to Missing, so an instance whose mode was never set reports that rather than any
    ''' real mode.
    ''' </summary>
    Public Property ExecutionMode As EnumSmartDataApplicationMode = EnumSmartDataApplicationMode.Missing

    Public Property Background As Boolean

    Public Property LocalScript As String

    Public Property FRG8 As String

    Public Enum EnumSmartDataApplicationMode
        ''' <summary>
        ''' Zero is the enum's default value, so an unassigned variable of this type also reads as
        ''' Missing.
        ''' </summary>
        Missing = 0
        UserCloudObjectMaintenance = 1
        DXStartFromShortCut = 2
        DXBackgroundExecution = 3
    End Enum
End Class
