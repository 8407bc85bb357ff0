Namespace boUDOExt
''' <summary>
''' ActionParams是一个类,Action执行时自动转为Json字符串
''' </summary>
Public Class ObjectActionParam
    Public Property Action As String
    ''' <summary>
    ''' Typed As Object, so any value fits, including Nothing; this class does no conversion or
    ''' checking itself.
    ''' </summary>
    Public Property ActionParams As Object
End Class
''' <summary>
''' ActionParams是一个Json字符串,Action执行时不转换
''' </summary>
Public Class ObjectActionParamWithJsonActionParams

    Public Property Action As String
    ''' <summary>
    ''' Stored exactly as assigned; nothing here checks that the string is valid JSON.
    ''' </summary>
    Public Property ActionParams As String
End Class

End Namespace
