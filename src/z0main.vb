''' <summary>
''' The start: torrelio.exe &lt;pid&gt; [param ...] runs the report script &lt;pid&gt;.properties
''' from its "Main" section, with the params handed to the script's initparam. This object is the
''' script's caller: it gives the pid and takes the action command.
''' </summary>
Class z0main
    Private lvstr_pid As String

    Public Sub New(ByVal vpstr_pid As String)
        lvstr_pid = vpstr_pid
    End Sub

    Public Function getPid() As String
        Return lvstr_pid
    End Function

    ''' <summary>
    ''' action(command, args...): writes the command and its arguments, each resolved, as one line
    ''' to standard output.
    ''' </summary>
    Public Sub dispatch(ByVal vpcls_tool As z0repTool, ByVal vpstr_command As String, ByVal vpstr_params() As String)
        Dim strLine As String = vpstr_command

        If vpstr_params IsNot Nothing Then
            For Each strParam As String In vpstr_params
                strLine = strLine & "," & vpcls_tool.getArgString(strParam)
            Next
        End If
        Console.WriteLine(strLine)
    End Sub

    Shared Function Main(ByVal args() As String) As Integer
        Dim clsMain As New z0main(args(0))
        Dim clsUtils As New z0repUtils
        Dim clsTool As New z0repTool
        Dim strParams As String = String.Empty
        Dim i As Integer

        For i = 1 To UBound(args)
            strParams = clsUtils.addParam(strParams, args(i))
        Next
        clsTool.setParameters(strParams)
        If Not clsTool.doPrint(clsMain) Then
            Console.Error.WriteLine(clsTool.getLastError)
            Return 1
        End If
        Return 0
    End Function
End Class
