' Records snapshots of files, directories, GAC assemblies and services into SQL Server tables
' through four writer classes that share one shape. Each class holds one INSERT ... SELECT command
' and its parameter objects, attaches them to the caller's connection in the constructor, and
' fixes @Num there for every row it writes. Write overwrites the other parameter values, stamps
' @Date with the local clock, turns unset strings into a single space and executes. The ToLast
' subquery links each new row to the newest earlier row with the same key, so repeated runs build
' a backward chain per directory, assembly or service.
Imports System
Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Writes one MyFile row per call, reusing the same command and parameter objects, so the
''' connection passed to the constructor must be open whenever Write runs.
''' </summary>
Class CMD_File
    ''' <summary>
    ''' The subquery runs before the new row exists, so ToLast gets the largest [i] already stored
    ''' for this Dir, or NULL on the first insert for it. Directory rows from CMD_Dir go into the
    ''' same table under the same key, so the chain can mix file and directory rows.
    ''' </summary>
    Private CMD_F As New SqlCommand("INSERT [MyFile]([Dir],[FileName],[CreationTime],[LastWriteTime],[Length],[MD5],[Date],[ToLast],[Num]) SELECT @Dir, @FileName, @CreationTime, @LastWriteTime, @Length, @Hash, @Date, (select top 1 [i] from [MyFile] where [Dir]=@Dir order by [i] desc),@Num")
    Private Dir_F As New SqlParameter("@Dir", SqlDbType.NVarChar)
    Private FileName_F As New SqlParameter("@FileName", SqlDbType.NVarChar)
    Private CreationTime_F As New SqlParameter("@CreationTime", SqlDbType.DateTime)
    Private LastWriteTime_F As New SqlParameter("@LastWriteTime", SqlDbType.DateTime)
    Private Length_F As New SqlParameter("@Length", SqlDbType.BigInt)
    Private Hash_F As New SqlParameter("@Hash", SqlDbType.Binary)
    Private Date_F As New SqlParameter("@Date", SqlDbType.DateTime)
    Private Num_F As New SqlParameter("@Num", SqlDbType.Int)

    ''' <summary>
    ''' Num is stored once here and never changed by Write, so every row from one instance carries
    ''' the same Num, e.g. a writer built with 5 tags all its rows 5.
    ''' </summary>
    Sub New(ByVal CN As SqlConnection, ByVal Num As Integer)
        CMD_F.Connection = CN
        CMD_F.Parameters.Add(Dir_F)
        CMD_F.Parameters.Add(FileName_F)
        CMD_F.Parameters.Add(CreationTime_F)
        CMD_F.Parameters.Add(LastWriteTime_F)
        CMD_F.Parameters.Add(Length_F)
        CMD_F.Parameters.Add(Hash_F)
        CMD_F.Parameters.Add(Date_F)
        CMD_F.Parameters.Add(Num_F)
        Num_F.Value = Num
    End Sub
    Function Write(ByVal Dir As String, ByVal FileName As String, ByVal CreationTime As Date, ByVal LastWriteTime As Date, ByVal Length As Long, ByVal Hash As Byte()) As Boolean
        Dir_F.Value = Dir
        FileName_F.Value = FileName
        Length_F.Value = Length
        ' SQL Server datetime cannot hold dates before 1753, so an unset Date is stored as
        ' 1/1/1900.
        CreationTime_F.Value = IIf(CreationTime = Date.MinValue, #1/1/1900#, CreationTime)
        LastWriteTime_F.Value = IIf(LastWriteTime = Date.MinValue, #1/1/1900#, LastWriteTime)
        Hash_F.Value = Hash
        ' Now is the local clock of this process, not the server time, and is read separately for
        ' each row.
        Date_F.Value = Now
        ' A Nothing String argument becomes " " here, but only NVarChar parameters match
        ' DbType.String, so the DateTime, BigInt, Binary and Int parameters are left as they are.
        For Each p As SqlParameter In CMD_F.Parameters
            If p.Value Is Nothing And p.DbType = DbType.String Then p.Value = " "
        Next
        ' On any exception the message is printed and Console.ReadLine blocks until Enter is
        ' pressed, so a failed insert pauses the whole run before False is returned.
        Try : CMD_F.ExecuteNonQuery() : Return True
        Catch ex As Exception : Console.WriteLine("Не удалось выполнить запись. " + ex.Message) : Console.ReadLine() : Return False
        End Try
    End Function
End Class
''' <summary>
''' Writes a directory row into MyFile, the same table CMD_File uses, but leaves FileName, Length
''' and MD5 out of the column list so those columns take whatever the table supplies for omitted
''' columns.
''' </summary>
Class CMD_Dir
    ''' <summary>
    ''' ToLast is looked up by the same Dir key as in CMD_File, so it may point at either a file row
    ''' or a directory row for that path.
    ''' </summary>
    Private CMD_D As New SqlCommand("INSERT [MyFile]( [Dir],[CreationTime],[LastWriteTime],[Date],[ToLast],[Num]) SELECT  @Dir, @CreationTime, @LastWriteTime,@Date, (select top 1 [i] from [MyFile] where [Dir]=@Dir order by [i] desc),@Num")
    Private Dir_D As New SqlParameter("@Dir", SqlDbType.NVarChar)
    Private CreationTime_D As New SqlParameter("@CreationTime", SqlDbType.DateTime)
    Private LastWriteTime_D As New SqlParameter("@LastWriteTime", SqlDbType.DateTime)
    Private Date_D As New SqlParameter("@Date", SqlDbType.DateTime)
    Private Num_D As New SqlParameter("@Num", SqlDbType.Int)

    Sub New(ByVal CN As SqlConnection, ByVal Num As Integer)
        CMD_D.Connection = CN
        CMD_D.Parameters.Add(Dir_D)
        CMD_D.Parameters.Add(CreationTime_D)
        CMD_D.Parameters.Add(LastWriteTime_D)
        CMD_D.Parameters.Add(Date_D)
        CMD_D.Parameters.Add(Num_D)
        Num_D.Value = Num
    End Sub
    Function Write(ByVal Dir As String, ByVal CreationTime As Date, ByVal LastWriteTime As Date) As Boolean
        Dir_D.Value = Dir
        ' Same mapping as in CMD_File.Write: Date.MinValue becomes 1/1/1900, and any other date,
        ' e.g. 3/4/2005, passes through unchanged.
        CreationTime_D.Value = IIf(CreationTime = Date.MinValue, #1/1/1900#, CreationTime)
        LastWriteTime_D.Value = IIf(LastWriteTime = Date.MinValue, #1/1/1900#, LastWriteTime)
        Date_D.Value = Now
        For Each p As SqlParameter In CMD_D.Parameters
            If p.Value Is Nothing And p.DbType = DbType.String Then p.Value = " "
        Next
        Try : CMD_D.ExecuteNonQuery() : Return True
        Catch ex As Exception : Console.WriteLine("Не удалось выполнить запись. " + ex.Message) : Console.ReadLine() : Return False
        End Try
    End Function
End Class
''' <summary>
''' Writes one MyGAC row per assembly; the chain key here is FullName, not Name, so two assemblies
''' with the same Name but different FullName form separate chains.
''' </summary>
Class CMD_GAC
    Private CMD_A As New SqlCommand("INSERT [MyGAC]([Name],[Version],[FullName],[Date],[ToLast],[Num]) SELECT @Name, @Version, @FullName, @Date, (select top 1 [i] from [MyGAC] where [FullName]=@FullName order by [i] desc),@Num")
    Private Name_A As New SqlParameter("@Name", SqlDbType.NVarChar)
    Private Version_A As New SqlParameter("@Version", SqlDbType.NVarChar)
    Private FullName_A As New SqlParameter("@FullName", SqlDbType.NVarChar)
    Private Date_A As New SqlParameter("@Date", SqlDbType.DateTime)
    Private Num_A As New SqlParameter("@Num", SqlDbType.NVarChar)

    Sub New(ByVal CN As SqlConnection, ByVal Num As Integer)
        CMD_A.Connection = CN
        CMD_A.Parameters.Add(Name_A)
        CMD_A.Parameters.Add(Version_A)
        CMD_A.Parameters.Add(FullName_A)
        CMD_A.Parameters.Add(Date_A)
        CMD_A.Parameters.Add(Num_A)
        Num_A.Value = Num
    End Sub
    ''' <summary>
    ''' All three string arguments may be Nothing; the loop below then sends " " in their place, so
    ''' the stored FullName and the ToLast lookup both use " " as the key.
    ''' </summary>
    Function Write(ByVal Name As String, ByVal Version As String, ByVal FullName As String) As Boolean
        Name_A.Value = Name
        Version_A.Value = Version
        FullName_A.Value = FullName
        Date_A.Value = Now
        For Each p As SqlParameter In CMD_A.Parameters
            If p.Value Is Nothing And p.DbType = DbType.String Then p.Value = " "
        Next
        Try : CMD_A.ExecuteNonQuery() : Return True
        Catch ex As Exception : Console.WriteLine("Не удалось выполнить запись. " + ex.Message) : Console.ReadLine() : Return False
        End Try
    End Function
End Class
Class CMD_Serv
    ''' <summary>
    ''' The chain key is the service Name, so ToLast finds the previous snapshot of the same service
    ''' regardless of DisplayName or Caption changes.
    ''' </summary>
    Private CMD_S As New SqlCommand("INSERT [MyServ] ([AcceptPause] ,[AcceptStop] ,[Caption] ,[CheckPoint] ,[CreationClassName] ,[Description] ,[DesktopInteract],[DisplayName] ,[ErrorControl] ,[ExitCode] ,[InstallDate] ,[Name] ,[PathName] ,[ProcessId] ,[ServiceSpecificExitCode],[ServiceType] ,[Started] ,[StartMode] ,[StartName] ,[State] ,[Status] ,[SystemCreationClassName] ,[SystemName],[TagId] ,[WaitHint] ,[Date] ,[ToLast] ,[Num])SELECT @AcceptPause, @AcceptStop, @Caption, @CheckPoint, @CreationClassName, @Description, @DesktopInteract, @DisplayName, @ErrorControl, @ExitCode, @InstallDate, @Name, @PathName, @ProcessId, @ServiceSpecificExitCode, @ServiceType, @Started, @StartMode, @StartName, @State, @Status, @SystemCreationClassName, @SystemName, @TagId, @WaitHint, @Date, (select top 1 [i] from [MyServ] where [Name]=@Name order by [i] desc), @Num")
    Private AcceptPause_S As New SqlParameter("@AcceptPause", SqlDbType.Bit)
    Private AcceptStop_S As New SqlParameter("@AcceptStop", SqlDbType.Bit)
    Private Caption_S As New SqlParameter("@Caption", SqlDbType.NVarChar)
    Private CheckPoint_S As New SqlParameter("@CheckPoint", SqlDbType.Int)
    Private CreationClassName_S As New SqlParameter("@CreationClassName", SqlDbType.NVarChar)
    Private Description_S As New SqlParameter("@Description", SqlDbType.NVarChar)
    Private DesktopInteract_S As New SqlParameter("@DesktopInteract", SqlDbType.Bit)
    Private DisplayName_S As New SqlParameter("@DisplayName", SqlDbType.NVarChar)
    Private ErrorControl_S As New SqlParameter("@ErrorControl", SqlDbType.NVarChar)
    Private ExitCode_S As New SqlParameter("@ExitCode", SqlDbType.Int)
    Private InstallDate_S As New SqlParameter("@InstallDate", SqlDbType.DateTime)
    Private Name_S As New SqlParameter("@Name", SqlDbType.NVarChar)
    Private PathName_S As New SqlParameter("@PathName", SqlDbType.NVarChar)
    Private ProcessId_S As New SqlParameter("@ProcessId", SqlDbType.Int)
    Private ServiceSpecificExitCode_S As New SqlParameter("@ServiceSpecificExitCode", SqlDbType.Int)
    Private ServiceType_S As New SqlParameter("@ServiceType", SqlDbType.NVarChar)
    Private Started_S As New SqlParameter("@Started", SqlDbType.Bit)
    Private StartMode_S As New SqlParameter("@StartMode", SqlDbType.NVarChar)
    Private StartName_S As New SqlParameter("@StartName", SqlDbType.NVarChar)
    Private State_S As New SqlParameter("@State", SqlDbType.NVarChar)
    Private Status_S As New SqlParameter("@Status", SqlDbType.NVarChar)
    Private SystemCreationClassName_S As New SqlParameter("@SystemCreationClassName", SqlDbType.NVarChar)
    Private SystemName_S As New SqlParameter("@SystemName", SqlDbType.NVarChar)
    Private TagId_S As New SqlParameter("@TagId", SqlDbType.Int)
    Private WaitHint_S As New SqlParameter("@WaitHint", SqlDbType.Int)
    Private Date_S As New SqlParameter("@Date", SqlDbType.DateTime)
    Private Num_S As New SqlParameter("@Num", SqlDbType.Int)

    Sub New(ByVal CN As SqlConnection, ByVal Num As Integer)
        CMD_S.Connection = CN
        CMD_S.Parameters.Add(AcceptPause_S)
        CMD_S.Parameters.Add(AcceptStop_S)
        CMD_S.Parameters.Add(Caption_S)
        CMD_S.Parameters.Add(CheckPoint_S)
        CMD_S.Parameters.Add(CreationClassName_S)
        CMD_S.Parameters.Add(Description_S)
        CMD_S.Parameters.Add(DesktopInteract_S)
        CMD_S.Parameters.Add(DisplayName_S)
        CMD_S.Parameters.Add(ErrorControl_S)
        CMD_S.Parameters.Add(ExitCode_S)
        CMD_S.Parameters.Add(InstallDate_S)
        CMD_S.Parameters.Add(Name_S)
        CMD_S.Parameters.Add(PathName_S)
        CMD_S.Parameters.Add(ProcessId_S)
        CMD_S.Parameters.Add(ServiceSpecificExitCode_S)
        CMD_S.Parameters.Add(ServiceType_S)
        CMD_S.Parameters.Add(Started_S)
        CMD_S.Parameters.Add(StartMode_S)
        CMD_S.Parameters.Add(StartName_S)
        CMD_S.Parameters.Add(State_S)
        CMD_S.Parameters.Add(Status_S)
        CMD_S.Parameters.Add(SystemCreationClassName_S)
        CMD_S.Parameters.Add(SystemName_S)
        CMD_S.Parameters.Add(TagId_S)
        CMD_S.Parameters.Add(WaitHint_S)
        CMD_S.Parameters.Add(Date_S)
        CMD_S.Parameters.Add(Num_S)
        Num_S.Value = Num
    End Sub
    ''' <summary>
    ''' Boolean and Integer arguments are value types and always carry a value; only the String
    ''' arguments can arrive as Nothing and be replaced by " " below.
    ''' </summary>
    Function Write(ByVal AcceptPause As Boolean, ByVal AcceptStop As Boolean, ByVal Caption As String, ByVal CheckPoint As Integer, ByVal CreationClassName As String, ByVal Description As String, ByVal DesktopInteract As Boolean, ByVal DisplayName As String, ByVal ErrorControl As String, ByVal ExitCode As Integer, ByVal InstallDate As Date, ByVal Name As String, ByVal PathName As String, ByVal ProcessId As Integer, ByVal ServiceSpecificExitCode As Integer, ByVal ServiceType As String, ByVal Started As Boolean, ByVal StartMode As String, ByVal StartName As String, ByVal State As String, ByVal Status As String, ByVal SystemCreationClassName As String, ByVal SystemName As String, ByVal TagId As Integer, ByVal WaitHint As Integer) As Boolean
        AcceptPause_S.Value = AcceptPause
        AcceptStop_S.Value = AcceptStop
        Caption_S.Value = Caption
        CheckPoint_S.Value = CheckPoint
        CreationClassName_S.Value = CreationClassName
        Description_S.Value = Description
        DesktopInteract_S.Value = DesktopInteract
        DisplayName_S.Value = DisplayName
        ErrorControl_S.Value = ErrorControl
        ExitCode_S.Value = ExitCode
        ' An unset InstallDate arrives as Date.MinValue and is stored as 1/1/1900, as in the file
        ' and directory writers.
        InstallDate_S.Value = IIf(InstallDate = Date.MinValue, #1/1/1900#, InstallDate)
        Name_S.Value = Name
        PathName_S.Value = PathName
        ProcessId_S.Value = ProcessId
        ServiceSpecificExitCode_S.Value = ServiceSpecificExitCode
        ServiceType_S.Value = ServiceType
        Started_S.Value = Started
        StartMode_S.Value = StartMode
        StartName_S.Value = StartName
        State_S.Value = State
        Status_S.Value = Status
        SystemCreationClassName_S.Value = SystemCreationClassName
        SystemName_S.Value = SystemName
        WaitHint_S.Value = WaitHint
        TagId_S.Value = TagId
        Date_S.Value = Now
        ' Of the 27 parameters only the NVarChar ones can be filled with " "; Bit, Int and
        ' DateTime parameters are set above from value types and are never Nothing here.
        For Each p As SqlParameter In CMD_S.Parameters
            If p.Value Is Nothing And p.DbType = DbType.String Then p.Value = " "
        Next
        ' Same failure handling as the other writers: print, wait for Enter, then return False, so
        ' the caller decides whether to go on with the next service.
        Try : CMD_S.ExecuteNonQuery() : Return True
        Catch ex As Exception : Console.WriteLine("Не удалось выполнить запись. " + ex.Message) : Console.ReadLine() : Return False
        End Try
    End Function
End Class
