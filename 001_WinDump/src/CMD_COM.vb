' Records one COM class registration per call as a row of the MyCOM table. It uses a single
' parameterized INSERT that is built once and reused. The constructor binds the command to the
' caller's connection, registers every parameter field and fixes the run number. Each Write call
' then overwrites all parameter values, stamps the current time, patches missing strings and
' executes. The command and its parameters are instance fields, so one instance can write many
' rows over the same connection. Concurrent Write calls on one instance would overwrite each
' other's values.
Imports System.Data.SqlClient
Class CMD_COM
    ''' <summary>
    ''' INSERT ... SELECT is used instead of VALUES so that [ToLast] can be filled by a subquery.
    ''' The subquery takes the highest [i] among rows already stored with the same ComponentId,
    ''' which links this row to the previous capture of that component. When the component has no
    ''' earlier row, the subquery returns nothing and [ToLast] gets NULL. [Num] comes from the
    ''' constructor and [Date] from Write.
    ''' </summary>
    Private CMD_C As New SqlCommand("INSERT INTO [MyCOM] ([AppID], [AutoConvertToClsid] ,[AutoTreatAsClsid] ,[Caption] ,[ComponentId] ,[Control] ,[DefaultIcon]" & _
",[Description] ,[InprocHandler] ,[InprocHandler32] ,[InprocServer] ,[InprocServer32] ,[Insertable] ,[JavaClass]" & _
",[LocalServer] ,[LocalServer32] ,[LongDisplayName] ,[ProgId] ,[SettingID] ,[ShortDisplayName] ,[ThreadingModel]" & _
",[ToolBoxBitmap32] ,[TreatAsClsid] ,[TypeLibraryId] ,[Version] ,[VersionIndependentProgId] ,[Date],[ToLast] ,[Num])SELECT" & _
" @AppID, @AutoConvertToClsid, @AutoTreatAsClsid ,@Caption ,@ComponentId ,@Control, @DefaultIcon, @Description" & _
",@InprocHandler, @InprocHandler32, @InprocServer, @InprocServer32, @Insertable, @JavaClass, @LocalServer" & _
",@LocalServer32, @LongDisplayName, @ProgId, @SettingID, @ShortDisplayName, @ThreadingModel, @ToolBoxBitmap32" & _
" ,@TreatAsClsid, @TypeLibraryId, @Version, @VersionIndependentProgId, @Date, " & _
"(select top 1 [i] from [MyCOM] where [ComponentId]=@ComponentId order by [i] desc), @Num")
    ''' <summary>
    ''' Each field's name must match its @-placeholder in the command text exactly. A placeholder
    ''' with no registered parameter makes execution fail.
    ''' </summary>
    Private AppID_C As New SqlParameter("@AppID", SqlDbType.NVarChar)
    Private AutoConvertToClsid_C As New SqlParameter("@AutoConvertToClsid", SqlDbType.NVarChar)
    Private AutoTreatAsClsid_C As New SqlParameter("@AutoTreatAsClsid", SqlDbType.NVarChar)
    Private Caption_C As New SqlParameter("@Caption", SqlDbType.NVarChar)
    Private ComponentId_C As New SqlParameter("@ComponentId", SqlDbType.NVarChar)
    Private Control_C As New SqlParameter("@Control", SqlDbType.Bit)
    Private DefaultIcon_C As New SqlParameter("@DefaultIcon", SqlDbType.NVarChar)
    Private Description_C As New SqlParameter("@Description", SqlDbType.NVarChar)
    Private InprocHandler_C As New SqlParameter("@InprocHandler", SqlDbType.NVarChar)
    Private InprocHandler32_C As New SqlParameter("@InprocHandler32", SqlDbType.NVarChar)
    Private InprocServer_C As New SqlParameter("@InprocServer", SqlDbType.NVarChar)
    Private InprocServer32_C As New SqlParameter("@InprocServer32", SqlDbType.NVarChar)
    Private Insertable_C As New SqlParameter("@Insertable", SqlDbType.Bit)
    Private JavaClass_C As New SqlParameter("@JavaClass", SqlDbType.NVarChar)
    Private LocalServer_C As New SqlParameter("@LocalServer", SqlDbType.NVarChar)
    Private LocalServer32_C As New SqlParameter("@LocalServer32", SqlDbType.NVarChar)
    Private LongDisplayName_C As New SqlParameter("@LongDisplayName", SqlDbType.NVarChar)
    Private ProgId_C As New SqlParameter("@ProgId", SqlDbType.NVarChar)
    Private SettingID_C As New SqlParameter("@SettingID", SqlDbType.NVarChar)
    Private ShortDisplayName_C As New SqlParameter("@ShortDisplayName", SqlDbType.NVarChar)
    Private ThreadingModel_C As New SqlParameter("@ThreadingModel", SqlDbType.NVarChar)
    Private ToolBoxBitmap32_C As New SqlParameter("@ToolBoxBitmap32", SqlDbType.NVarChar)
    Private TreatAsClsid_C As New SqlParameter("@TreatAsClsid", SqlDbType.NVarChar)
    Private TypeLibraryId_C As New SqlParameter("@TypeLibraryId", SqlDbType.NVarChar)
    Private Version_C As New SqlParameter("@Version", SqlDbType.NVarChar)
    Private VersionIndependentProgId_C As New SqlParameter("@VersionIndependentProgId", SqlDbType.NVarChar)
    Private Date_C As New SqlParameter("@Date", SqlDbType.DateTime)
    ''' <summary>
    ''' Holds the run number given to the constructor. Write never changes it, so every row written
    ''' by one instance shares the same [Num].
    ''' </summary>
    Private Num_C As New SqlParameter("@Num", SqlDbType.Int)
    ''' <summary>
    ''' CN is only attached here, not opened. The caller must open it before calling Write,
    ''' otherwise ExecuteNonQuery throws and Write reports failure.
    ''' </summary>
    Public Sub New(ByVal CN As SqlConnection, ByVal Num As Integer)
        CMD_C.Connection = CN
        ' The parameter objects themselves are added to the command. Later assignments to each
        ' field's Value in Write therefore reach the command without re-adding anything.
        CMD_C.Parameters.Add(AppID_C)
        CMD_C.Parameters.Add(AutoConvertToClsid_C)
        CMD_C.Parameters.Add(AutoTreatAsClsid_C)
        CMD_C.Parameters.Add(Caption_C)
        CMD_C.Parameters.Add(ComponentId_C)
        CMD_C.Parameters.Add(Control_C)
        CMD_C.Parameters.Add(DefaultIcon_C)
        CMD_C.Parameters.Add(Description_C)
        CMD_C.Parameters.Add(InprocHandler_C)
        CMD_C.Parameters.Add(InprocHandler32_C)
        CMD_C.Parameters.Add(InprocServer_C)
        CMD_C.Parameters.Add(InprocServer32_C)
        CMD_C.Parameters.Add(Insertable_C)
        CMD_C.Parameters.Add(JavaClass_C)
        CMD_C.Parameters.Add(LocalServer_C)
        CMD_C.Parameters.Add(LocalServer32_C)
        CMD_C.Parameters.Add(LongDisplayName_C)
        CMD_C.Parameters.Add(ProgId_C)
        CMD_C.Parameters.Add(SettingID_C)
        CMD_C.Parameters.Add(ShortDisplayName_C)
        CMD_C.Parameters.Add(ThreadingModel_C)
        CMD_C.Parameters.Add(ToolBoxBitmap32_C)
        CMD_C.Parameters.Add(TreatAsClsid_C)
        CMD_C.Parameters.Add(TypeLibraryId_C)
        CMD_C.Parameters.Add(Version_C)
        CMD_C.Parameters.Add(VersionIndependentProgId_C)
        CMD_C.Parameters.Add(Date_C)
        CMD_C.Parameters.Add(Num_C)
        Num_C.Value = Num
    End Sub
    ''' <summary>
    ''' Returns True when the row was inserted and False after any exception. Every parameter except
    ''' Num is reassigned on each call, so no value from a previous row carries over.
    ''' </summary>
    Public Function Write(ByVal AppID As String, _
    ByVal AutoConvertToClsid As String, _
    ByVal AutoTreatAsClsid As String, _
    ByVal Caption As String, _
    ByVal ComponentId As String, _
    ByVal Control As Boolean, _
    ByVal DefaultIcon As String, _
    ByVal Description As String, _
    ByVal InprocHandler As String, _
    ByVal InprocHandler32 As String, _
    ByVal InprocServer As String, _
    ByVal InprocServer32 As String, _
    ByVal Insertable As Boolean, _
    ByVal JavaClass As String, _
    ByVal LocalServer As String, _
    ByVal LocalServer32 As String, _
    ByVal LongDisplayName As String, _
    ByVal ProgId As String, _
    ByVal SettingID As String, _
    ByVal ShortDisplayName As String, _
    ByVal ThreadingModel As String, _
    ByVal ToolBoxBitmap32 As String, _
    ByVal TreatAsClsid As String, _
    ByVal TypeLibraryId As String, _
    ByVal Version As String, _
    ByVal VersionIndependentProgId As String) As Boolean
        AppID_C.Value = AppID
        AutoConvertToClsid_C.Value = AutoConvertToClsid
        AutoTreatAsClsid_C.Value = AutoTreatAsClsid
        Caption_C.Value = Caption
        ' ComponentId feeds both its own column and the [ToLast] subquery, which looks up earlier
        ' rows with this same value.
        ComponentId_C.Value = ComponentId
        Control_C.Value = Control
        DefaultIcon_C.Value = DefaultIcon
        Description_C.Value = Description
        InprocHandler_C.Value = InprocHandler
        InprocHandler32_C.Value = InprocHandler32
        InprocServer_C.Value = InprocServer
        InprocServer32_C.Value = InprocServer32
        Insertable_C.Value = Insertable
        JavaClass_C.Value = JavaClass
        LocalServer_C.Value = LocalServer
        LocalServer32_C.Value = LocalServer32
        LongDisplayName_C.Value = LongDisplayName
        ProgId_C.Value = ProgId
        SettingID_C.Value = SettingID
        ShortDisplayName_C.Value = ShortDisplayName
        ThreadingModel_C.Value = ThreadingModel
        ToolBoxBitmap32_C.Value = ToolBoxBitmap32
        TreatAsClsid_C.Value = TreatAsClsid
        TypeLibraryId_C.Value = TypeLibraryId
        Version_C.Value = Version
        VersionIndependentProgId_C.Value = VersionIndependentProgId
        ' Now is the local time taken at each write, so rows from one run can carry slightly
        ' different [Date] values.
        Date_C.Value = Now
        ' SqlClient treats a parameter whose Value is Nothing as not supplied, and the statement
        ' then fails. To avoid this, every NVarChar parameter (DbType.String) left as Nothing gets
        ' a single space instead. Bit parameters cannot be Nothing because they come from Boolean
        ' arguments. For example, passing Nothing as AppID stores a single space in [AppID].
        For Each parameter As SqlParameter In CMD_C.Parameters
            If parameter.Value Is Nothing And parameter.DbType = DbType.String Then
                parameter.Value = " "
            End If
        Next
        ' Any failure, such as a closed connection or a value the database rejects, is printed to
        ' the console. Console.ReadLine then blocks until Enter is pressed, pausing the whole
        ' program before False is returned.
        Try
            CMD_C.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Console.WriteLine("Не удалось выполнить запись. " & ex.Message)
            Console.ReadLine()
            Return False
        End Try
    End Function
End Class
