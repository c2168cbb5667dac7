' Writes one service-style entry per call into the MyDRV table, covering start mode, state, path,
' flags and exit codes. It follows the same pattern as CMD_COM: one INSERT command and its
' parameter fields are built per instance. The constructor binds them to the caller's connection
' with a fixed run number, and each Write call refills them before execution. Write converts an
' unset install date, fills missing strings with a space, and returns whether the insert
' succeeded.
Imports System.Data.SqlClient
Class CMD_DRV
    ''' <summary>
    ''' Here [ToLast] is keyed on [Name]. The subquery picks the highest [i] of earlier MyDRV rows
    ''' with the same Name, or yields NULL for a name seen for the first time.
    ''' </summary>
    Private CMD_R As New SqlCommand("INSERT [MyDRV] ([AcceptPause] ,[AcceptStop] ,[Caption] ,[CreationClassName] " & _
",[Description] ,[DesktopInteract],[DisplayName], [ErrorControl] ,[ExitCode] ,[InstallDate] ,[Name] " & _
",[PathName] ,[ServiceSpecificExitCode] ,[ServiceType],[Started] ,[StartMode] ,[StartName] ,[State] " & _
",[Status] ,[SystemCreationClassName] ,[SystemName],[TagId] ,[Date] ,[ToLast] ,[Num])SELECT " & _
"@AcceptPause, @AcceptStop, @Caption, @CreationClassName, @Description, @DesktopInteract, @DisplayName" & _
", @ErrorControl, @ExitCode, @InstallDate, @Name, @PathName, @ServiceSpecificExitCode, @ServiceType" & _
", @Started, @StartMode, @StartName, @State, @Status, @SystemCreationClassName, @SystemName, @TagId, @Date, " & _
"(select top 1 [i] from [MyDRV] where [Name]=@Name order by [i] desc), @Num")
    Private AcceptPause_R As New SqlParameter("@AcceptPause", SqlDbType.Bit)
    Private AcceptStop_R As New SqlParameter("@AcceptStop", SqlDbType.Bit)
    Private Caption_R As New SqlParameter("@Caption", SqlDbType.NVarChar)
    Private CreationClassName_R As New SqlParameter("@CreationClassName", SqlDbType.NVarChar)
    Private Description_R As New SqlParameter("@Description", SqlDbType.NVarChar)
    Private DesktopInteract_R As New SqlParameter("@DesktopInteract", SqlDbType.Bit)
    Private DisplayName_R As New SqlParameter("@DisplayName", SqlDbType.NVarChar)
    Private ErrorControl_R As New SqlParameter("@ErrorControl", SqlDbType.NVarChar)
    Private ExitCode_R As New SqlParameter("@ExitCode", SqlDbType.Int)
    Private InstallDate_R As New SqlParameter("@InstallDate", SqlDbType.DateTime)
    Private Name_R As New SqlParameter("@Name", SqlDbType.NVarChar)
    Private PathName_R As New SqlParameter("@PathName", SqlDbType.NVarChar)
    Private ServiceSpecificExitCode_R As New SqlParameter("@ServiceSpecificExitCode", SqlDbType.Int)
    Private ServiceType_R As New SqlParameter("@ServiceType", SqlDbType.NVarChar)
    Private Started_R As New SqlParameter("@Started", SqlDbType.Bit)
    Private StartMode_R As New SqlParameter("@StartMode", SqlDbType.NVarChar)
    Private StartName_R As New SqlParameter("@StartName", SqlDbType.NVarChar)
    Private State_R As New SqlParameter("@State", SqlDbType.NVarChar)
    Private Status_R As New SqlParameter("@Status", SqlDbType.NVarChar)
    Private SystemCreationClassName_R As New SqlParameter("@SystemCreationClassName", SqlDbType.NVarChar)
    Private SystemName_R As New SqlParameter("@SystemName", SqlDbType.NVarChar)
    Private TagId_R As New SqlParameter("@TagId", SqlDbType.Int)
    Private Date_R As New SqlParameter("@Date", SqlDbType.DateTime)
    Private Num_R As New SqlParameter("@Num", SqlDbType.Int)
    ''' <summary>
    ''' CN must already be open when Write runs. Num is stored once and applies to every row this
    ''' instance writes.
    ''' </summary>
    Public Sub New(ByVal CN As SqlConnection, ByVal Num As Integer)
        CMD_R.Connection = CN
        CMD_R.Parameters.Add(AcceptPause_R)
        CMD_R.Parameters.Add(AcceptStop_R)
        CMD_R.Parameters.Add(Caption_R)
        CMD_R.Parameters.Add(CreationClassName_R)
        CMD_R.Parameters.Add(Description_R)
        CMD_R.Parameters.Add(DesktopInteract_R)
        CMD_R.Parameters.Add(DisplayName_R)
        CMD_R.Parameters.Add(ErrorControl_R)
        CMD_R.Parameters.Add(ExitCode_R)
        CMD_R.Parameters.Add(InstallDate_R)
        CMD_R.Parameters.Add(Name_R)
        CMD_R.Parameters.Add(PathName_R)
        CMD_R.Parameters.Add(ServiceSpecificExitCode_R)
        CMD_R.Parameters.Add(ServiceType_R)
        CMD_R.Parameters.Add(Started_R)
        CMD_R.Parameters.Add(StartMode_R)
        CMD_R.Parameters.Add(StartName_R)
        CMD_R.Parameters.Add(State_R)
        CMD_R.Parameters.Add(Status_R)
        CMD_R.Parameters.Add(SystemCreationClassName_R)
        CMD_R.Parameters.Add(SystemName_R)
        CMD_R.Parameters.Add(TagId_R)
        CMD_R.Parameters.Add(Date_R)
        CMD_R.Parameters.Add(Num_R)

        Num_R.Value = Num
    End Sub
    ''' <summary>
    ''' Integer and Boolean arguments reach the database exactly as given, including zero and False.
    ''' Only String arguments can be Nothing, and those are patched before execution.
    ''' </summary>
    Public Function Write(ByVal AcceptPause As Boolean, _
    ByVal AcceptStop As Boolean, _
    ByVal Caption As String, _
    ByVal CreationClassName As String, _
    ByVal Description As String, _
    ByVal DesktopInteract As Boolean, _
    ByVal DisplayName As String, _
    ByVal ErrorControl As String, _
    ByVal ExitCode As Integer, _
    ByVal InstallDate As Date, _
    ByVal Name As String, _
    ByVal PathName As String, _
    ByVal ServiceSpecificExitCode As Integer, _
    ByVal ServiceType As String, _
    ByVal Started As Boolean, _
    ByVal StartMode As String, _
    ByVal StartName As String, _
    ByVal State As String, _
    ByVal Status As String, _
    ByVal SystemCreationClassName As String, _
    ByVal SystemName As String, _
    ByVal TagId As Integer) As Boolean
        AcceptPause_R.Value = AcceptPause
        AcceptStop_R.Value = AcceptStop
        Caption_R.Value = Caption
        CreationClassName_R.Value = CreationClassName
        Description_R.Value = Description
        DesktopInteract_R.Value = DesktopInteract
        DisplayName_R.Value = DisplayName
        ErrorControl_R.Value = ErrorControl
        ExitCode_R.Value = ExitCode
        ' SQL Server DATETIME starts in 1753, so Date.MinValue (year 1, the default for an unset
        ' Date) would fail to convert. It is stored as 1 January 1900 instead, and any other date
        ' passes through unchanged. IIf evaluates both branches and returns Object, which the
        ' parameter's Value accepts directly.
        InstallDate_R.Value = IIf(InstallDate = Date.MinValue, #1/1/1900#, InstallDate)
        ' Name is also the lookup key of the [ToLast] subquery, so rows with the same Name chain
        ' together across runs.
        Name_R.Value = Name
        PathName_R.Value = PathName
        ServiceSpecificExitCode_R.Value = ServiceSpecificExitCode
        ServiceType_R.Value = ServiceType
        Started_R.Value = Started
        StartMode_R.Value = StartMode
        StartName_R.Value = StartName
        State_R.Value = State
        Status_R.Value = Status
        SystemCreationClassName_R.Value = SystemCreationClassName
        SystemName_R.Value = SystemName
        TagId_R.Value = TagId
        Date_R.Value = Now
        ' Nothing strings are replaced with a single space so that no NVarChar placeholder is left
        ' unsupplied. For example, a driver with no Description is stored with a space in that
        ' column.
        For Each parameter As SqlParameter In CMD_R.Parameters
            If parameter.Value Is Nothing And parameter.DbType = DbType.String Then
                parameter.Value = " "
            End If
        Next
        ' On failure the message is printed and the program waits for Enter before returning
        ' False, so an unattended run stops here.
        Try
            CMD_R.executenonquery()
            Return True
        Catch ex As Exception
            Console.WriteLine("Не удалось выполнить запись. " & ex.Message)
            Console.ReadLine()
            Return False

        End Try
    End Function
End Class
