''' <summary>
''' Plain property holders carry a command with its parameters, a keyed entry with its current and
''' new keys and section markers, and a loop with its break objects. Each holder keeps a count
''' beside an untyped field that holds its parameters, keys or breaks. z0repUtils wraps a
''' z0procUtils instance created in its constructor and forwards addParam and getParams to it. It
''' also keeps the most recent error text, which getLastError returns. None of the holders check
''' their values or keep their counts in step with the stored fields.
''' </summary>
Class z0repToolInfo
    Private lvstr_command As String
    Private lvlng_paramcount As Integer
    ''' <summary>
    ''' Declared without a type, so it is Object and can hold an array or any other value.
    ''' </summary>
    Private lvstr_params
#Region "デフォルト関数"
    Private Sub Class_Initialize()
    End Sub
    Public Sub New()
        Call Class_Initialize()
    End Sub
    Private Sub Class_Terminate()
    End Sub
#End Region
#Region "Public property"
    Public Property strCommand As String
        Get
            Return lvstr_command
        End Get
        Set(ByVal value As String)
            lvstr_command = value
        End Set
    End Property
    ''' <summary>
    ''' Stored on its own: setting strParams does not update this count, and setting the count does
    ''' not resize strParams.
    ''' </summary>
    Public Property lngParamCount As Integer
        Get
            Return lvlng_paramcount
        End Get
        Set(ByVal value As Integer)
            lvlng_paramcount = value
        End Set
    End Property
    Public Property strParams
        Get
            strParams = lvstr_params
        End Get
        Set(ByVal value)
            lvstr_params = value
        End Set
    End Property
#End Region
End Class
Class z0repToolKeyInfo
    Private lvstr_id As String
    Private lvstr_newkey As String
    Private lvstr_nowkey As String
    Private lvlng_keycount As Integer
    ''' <summary>
    ''' Untyped like lvstr_params, so it holds whatever strKeys is given.
    ''' </summary>
    Private lvstr_keys
    Private lvstr_secbegin As String
    Private lvstr_secend As String
#Region "デフォルト関数"
    Private Sub Class_Initialize()
    End Sub
    Public Sub New()
        Call Class_Initialize()
    End Sub
    Private Sub Class_Terminate()
    End Sub
#End Region
#Region "Public property"
    Public Property strId As String
        Get
            Return lvstr_id
        End Get
        Set(ByVal value As String)
            lvstr_id = value
        End Set
    End Property
    Public Property strNewKey As String
        Get
            Return lvstr_newkey
        End Get
        Set(ByVal value As String)
            lvstr_newkey = value
        End Set
    End Property
    Public Property strNowKey As String
        Get
            Return lvstr_nowkey
        End Get
        Set(ByVal value As String)
            lvstr_nowkey = value
        End Set
    End Property
    ''' <summary>
    ''' Independent of strKeys, and neither setter updates the other.
    ''' </summary>
    Public Property lngKeyCount As Integer
        Get
            Return lvlng_keycount
        End Get
        Set(ByVal value As Integer)
            lvlng_keycount = value
        End Set
    End Property
    Public Property strKeys
        Get
            strKeys = lvstr_keys
        End Get
        Set(ByVal value)
            lvstr_keys = value
        End Set
    End Property
    Public Property strSecbegin As String
        Get
            Return lvstr_secbegin
        End Get
        Set(ByVal value As String)
            lvstr_secbegin = value
        End Set
    End Property
    Public Property strSecend As String
        Get
            Return lvstr_secend
        End Get
        Set(ByVal value As String)
            lvstr_secend = value
        End Set
    End Property
#End Region
End Class
Class z0repToolLoopInfo
    Private lvstr_rskey As String
    Private lvlng_breakcount As Integer
    ''' <summary>
    ''' Typed as Object, so the breaks can be an array, a collection or a single object.
    ''' </summary>
    Private lvcls_breaks
#Region "デフォルト関数"
    Private Sub Class_Initialize()
    End Sub
    Public Sub New()
        Call Class_Initialize()
    End Sub
    Private Sub Class_Terminate()
    End Sub
#End Region
#Region "Public property"
    Public Property strRskey As String
        Get
            Return lvstr_rskey
        End Get
        Set(ByVal value As String)
            lvstr_rskey = value
        End Set
    End Property
    ''' <summary>
    ''' Not derived from clsBreaks; it holds whatever value was last set.
    ''' </summary>
    Public Property lngBreakCount As Integer
        Get
            Return lvlng_breakcount
        End Get
        Set(ByVal value As Integer)
            lvlng_breakcount = value
        End Set
    End Property
    Public Property clsBreaks
        Get
            Return lvcls_breaks
        End Get
        Set(ByVal value)
            lvcls_breaks = value
        End Set
    End Property
#End Region
End Class
Class z0repUtils
    Private Const LC_CLASS_NAME As String = "z0repUtils"
    ''' <summary>
    ''' Created for each instance in New, and the addParam and getParams wrappers call it.
    ''' </summary>
    Private lvcls_proc As z0procUtils
    Private lvstr_errormessage As String
#Region "デフォルト関数"
    Public Sub New()
        lvcls_proc = New z0procUtils
    End Sub
#End Region
#Region "エラー処理ルーチン"
    Private Sub lsetError(ByVal vpstr_value As String)
        ' Replaces any earlier message and tags it with the class, so "x" is stored as
        ' "(z0repUtils)->x".
        lvstr_errormessage = "(z0repUtils)->" + vpstr_value
    End Sub
    Private Sub lsetErrorException()
        ' Reads the description from the VB Err object, so it reports the most recent error
        ' raised.
        Call lsetError("[Exception]" + Err.Description)
    End Sub
    Public Function getLastError() As String
        ' Returns Nothing until an error has been recorded, and each message stays until the next
        ' one replaces it.
        getLastError = lvstr_errormessage
    End Function
#End Region
#Region "inclusion z0procUtils"
    Public Function addParam(ByVal vpstr_value As String, ByVal vpstr_param As String) As String
        ' Both arguments pass straight through, and the result is whatever z0procUtils.addParam
        ' returns.
        addParam = lvcls_proc.addParam(vpstr_value, vpstr_param)
    End Function
    Public Sub getParams(ByVal vpstr_value As String, ByRef rpstr_params() As String)
        ' The caller's array is filled through the ByRef parameter of the forwarded call.
        Call lvcls_proc.getParams(vpstr_value, rpstr_params)
    End Sub
#End Region
End Class
