' Reads WMI objects (software features, classic COM class settings, hotfixes, system drivers and
' services) into plain field holders, each built from one ManagementObject and able to pass its
' fields in a fixed order to a writer's Write. CMD_Soft is the writer shown here: it stores one
' software-feature row in the MySoft table with a parameterized INSERT … SELECT. Its constructor
' binds the parameter objects to one connection and a Num value once, and each Write call then
' overwrites the values and runs the same command. The connection must already be open when Write
' runs, or ExecuteNonQuery fails inside the Try and Write returns False. WmiDate converts WMI
' datetime text for the holders that carry an InstallDate.
Imports System.Data.SqlClient
Imports System.Management

Class CMD_Soft
    ''' <summary>
    ''' ToLast is filled by a subquery that takes the highest [i] among rows already stored with the
    ''' same IdentifyingNumber. A new row therefore points back to the latest earlier row for that
    ''' number. The subquery runs before the insert, so it never finds the row being added, and it
    ''' yields NULL the first time a number is seen.
    ''' </summary>
    Private ReadOnly CMD_P As New SqlCommand("INSERT [MySoft] ([Accesses] ,[Attributes] ,[Caption] ,[Description] ,[IdentifyingNumber] ,[InstallDate] ,[InstallState],[LastUse] ,[Name] ,[ProductName] ,[Status] ,[Vendor] ,[Version] ,[Date] ,[ToLast] ,[Num])" & _
     "SELECT @Accesses, @Attributes, @Caption, @Description, @IdentifyingNumber, @InstallDate, @InstallState," & _
     "@LastUse, @Name, @ProductName, @Status, @Vendor, @Version, @Date, (select top 1 [i] from [MySoft] where [IdentifyingNumber]=@IdentifyingNumber order by [i] desc), @Num")
    ''' <summary>
    ''' The parameters are fields, not locals, so one set of SqlParameter objects serves every Write
    ''' call on this instance. Each call only replaces their Value.
    ''' </summary>
    Private ReadOnly _
        Accesses_P As New SqlParameter("@Accesses", SqlDbType.SmallInt), _
        Attributes_P As New SqlParameter("@Attributes", SqlDbType.SmallInt), _
        Caption_P As New SqlParameter("@Caption", SqlDbType.NVarChar), _
        Description_P As New SqlParameter("@Description", SqlDbType.NVarChar), _
        IdentifyingNumber_P As New SqlParameter("@IdentifyingNumber", SqlDbType.NVarChar), _
        InstallDate_P As New SqlParameter("@InstallDate", SqlDbType.DateTime), _
        InstallState_P As New SqlParameter("@InstallState", SqlDbType.SmallInt), _
        LastUse_P As New SqlParameter("@LastUse", SqlDbType.NVarChar), _
        Name_P As New SqlParameter("@Name", SqlDbType.NVarChar), _
        ProductName_P As New SqlParameter("@ProductName", SqlDbType.NVarChar), _
        Status_P As New SqlParameter("@Status", SqlDbType.NVarChar), _
        Vendor_P As New SqlParameter("@Vendor", SqlDbType.NVarChar), _
        Version_P As New SqlParameter("@Version", SqlDbType.NVarChar), _
        Date_P As New SqlParameter("@Date", SqlDbType.DateTime), _
        Num_P As New SqlParameter("@Num", SqlDbType.Int)

    ''' <summary>
    ''' Binds the command to CN and attaches every parameter once; adding them again on later writes
    ''' would duplicate names. Num is fixed here, so every row this instance writes carries the same
    ''' Num.
    ''' </summary>
    Public Sub New(ByVal CN As SqlConnection, ByVal Num As Integer)
        CMD_P.Connection = CN
        CMD_P.Parameters.Add(Accesses_P)
        CMD_P.Parameters.Add(Attributes_P)
        CMD_P.Parameters.Add(Caption_P)
        CMD_P.Parameters.Add(Description_P)
        CMD_P.Parameters.Add(IdentifyingNumber_P)
        CMD_P.Parameters.Add(InstallDate_P)
        CMD_P.Parameters.Add(InstallState_P)
        CMD_P.Parameters.Add(LastUse_P)
        CMD_P.Parameters.Add(Name_P)
        CMD_P.Parameters.Add(ProductName_P)
        CMD_P.Parameters.Add(Status_P)
        CMD_P.Parameters.Add(Vendor_P)
        CMD_P.Parameters.Add(Version_P)
        CMD_P.Parameters.Add(Date_P)
        CMD_P.Parameters.Add(Num_P)
        Num_P.Value = Num
    End Sub
    ''' <summary>
    ''' Parameters must stay in this order, because the Save methods pass their fields by position.
    ''' Returns True when the insert runs and False after reporting the error.
    ''' </summary>
    Public Function Write( _
 ByVal Accesses As UInt16, _
 ByVal Attributes As UInt16, _
 ByVal Caption As String, _
 ByVal Description As String, _
 ByVal IdentifyingNumber As String, _
 ByVal InstallDate As DateTime, _
 ByVal InstallState As UInt16, _
 ByVal LastUse As String, _
 ByVal Name As String, _
 ByVal ProductName As String, _
 ByVal Status As String, _
 ByVal Vendor As String, _
 ByVal Version As String _
 ) As Boolean
        Accesses_P.Value = Accesses
        Attributes_P.Value = Attributes
        Caption_P.Value = Caption
        Description_P.Value = Description
        IdentifyingNumber_P.Value = IdentifyingNumber
        ' Date.MinValue, which is what WmiDate returns for a null WMI date, is below the smallest
        ' value SQL Server's datetime type accepts. It is therefore swapped for the fixed fallback
        ' literal. Any real date passes through unchanged.
        InstallDate_P.Value = IIf(InstallDate = Date.MinValue, #1/1/1900#, InstallDate)
        InstallState_P.Value = InstallState
        LastUse_P.Value = LastUse
        Name_P.Value = Name
        ProductName_P.Value = ProductName
        Status_P.Value = Status
        Vendor_P.Value = Vendor
        Version_P.Value = Version
        ' Date is the local clock time of this call, not of the WMI read, so rows written in one
        ' run differ by the time each write took.
        Date_P.Value = Now
        Dim MyParameter As SqlParameter
        ' The Num parameter is an Int and is set in the constructor, and the date and numeric
        ' values are value types, so in practice this loop only meets string parameters.
        For Each MyParameter In CMD_P.Parameters
            ' A parameter whose Value is Nothing is not sent to SQL Server, and the command then
            ' fails with a missing-parameter error. A string field that WMI left null is therefore
            ' stored as a single space instead. NVarChar parameters report DbType.String, which is
            ' what the check matches.
            If MyParameter.Value Is Nothing And MyParameter.DbType = DbType.String Then
                MyParameter.Value = " "
            End If
        Next

        ' Any database error, including a type conversion the server or the parameter rejects, is
        ' caught here rather than thrown to the caller.
        Try
            CMD_P.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            ' The message text is followed by the exception's own message so the console shows the
            ' cause.
            Console.WriteLine("Не удалось выполнить запись. " & ex.Message)
            ' Blocks until Enter is pressed, so an unattended run stops at the first failed write.
            Console.ReadLine()
            Return False
        End Try
    End Function
End Class
''' <summary>
''' Holds one Win32_SoftwareFeature instance's values as typed fields, so the conversions happen
''' once in the constructor and Save only forwards them.
''' </summary>
Class A_Win32_SoftwareFeature
    Private _
        Accesses As UInt16, _
        Attributes As UInt16, _
        Caption As String, _
        Description As String, _
        IdentifyingNumber As String, _
        InstallDate As Date, _
        InstallState As UInt16, _
        LastUse As String, _
        Name As String, _
        ProductName As String, _
        Status As String, _
        Vendor As String, _
        Version As String
    ''' <summary>
    ''' Each property is converted on assignment, InstallDate from WMI's datetime text. A null
    ''' value becomes 0 for the UInt16 fields, Date.MinValue for InstallDate and Nothing for
    ''' strings. A value that cannot convert to the field's type throws here, before anything is
    ''' written.
    ''' </summary>
    Public Sub New(ByVal X As ManagementObject)
        Accesses = X.GetPropertyValue("Accesses")
        Attributes = X.GetPropertyValue("Attributes")
        Caption = X.GetPropertyValue("Caption")
        Description = X.GetPropertyValue("Description")
        IdentifyingNumber = X.GetPropertyValue("IdentifyingNumber")
        InstallDate = WmiDate(X.GetPropertyValue("InstallDate"))
        InstallState = X.GetPropertyValue("InstallState")
        LastUse = X.GetPropertyValue("LastUse")
        Name = X.GetPropertyValue("Name")
        ProductName = X.GetPropertyValue("ProductName")
        Status = X.GetPropertyValue("Status")
        Vendor = X.GetPropertyValue("Vendor")
        Version = X.GetPropertyValue("Version")
    End Sub

    ''' <summary>
    ''' Forwards the fields positionally in the exact order CMD_Soft.Write declares them. Swapping
    ''' two same-typed arguments would compile but store values in the wrong columns.
    ''' </summary>
    Public Function Save(ByVal CMD As CMD_Soft) As Boolean
        Return CMD.Write( _
        Accesses, _
        Attributes, _
        Caption, _
        Description, _
        IdentifyingNumber, _
        InstallDate, _
        InstallState, _
        LastUse, _
        Name, _
        ProductName, _
        Status, _
        Vendor, _
        Version _
        )
    End Function
End Class
''' <summary>
''' Holds one classic COM class setting as typed fields. The Object values from GetPropertyValue are
''' converted on assignment: a null becomes False for Control, Insertable and JavaClass and stays
''' Nothing for the strings. A value that cannot convert throws in the constructor.
''' </summary>
Class A_Win32_ClassicCOMClassSetting
    Private _
AppID As String, _
AutoConvertToClsid As String, _
AutoTreatAsClsid As String, _
Caption As String, _
ComponentId As String, _
Control As Boolean, _
DefaultIcon As String, _
Description As String, _
InprocHandler As String, _
InprocHandler32 As String, _
InprocServer As String, _
InprocServer32 As String, _
Insertable As Boolean, _
JavaClass As Boolean, _
LocalServer As String, _
LocalServer32 As String, _
LongDisplayName As String, _
ProgId As String, _
SettingID As String, _
ShortDisplayName As String, _
ThreadingModel As String, _
ToolBoxBitmap32 As String, _
TreatAsClsid As String, _
TypeLibraryId As String, _
Version As String, _
VersionIndependentProgId As String
    Public Sub New(ByVal X As ManagementObject)
        AppID = X.GetPropertyValue("AppID")
        AutoConvertToClsid = X.GetPropertyValue("AutoConvertToClsid")
        AutoTreatAsClsid = X.GetPropertyValue("AutoTreatAsClsid")
        Caption = X.GetPropertyValue("Caption")
        ComponentId = X.GetPropertyValue("ComponentId")
        Control = X.GetPropertyValue("Control")
        DefaultIcon = X.GetPropertyValue("DefaultIcon")
        Description = X.GetPropertyValue("Description")
        InprocHandler = X.GetPropertyValue("InprocHandler")
        InprocHandler32 = X.GetPropertyValue("InprocHandler32")
        InprocServer = X.GetPropertyValue("InprocServer")
        InprocServer32 = X.GetPropertyValue("InprocServer32")
        Insertable = X.GetPropertyValue("Insertable")
        JavaClass = X.GetPropertyValue("JavaClass")
        LocalServer = X.GetPropertyValue("LocalServer")
        LocalServer32 = X.GetPropertyValue("LocalServer32")
        LongDisplayName = X.GetPropertyValue("LongDisplayName")
        ProgId = X.GetPropertyValue("ProgId")
        SettingID = X.GetPropertyValue("SettingID")
        ShortDisplayName = X.GetPropertyValue("ShortDisplayName")
        ThreadingModel = X.GetPropertyValue("ThreadingModel")
        ToolBoxBitmap32 = X.GetPropertyValue("ToolBoxBitmap32")
        TreatAsClsid = X.GetPropertyValue("TreatAsClsid")
        TypeLibraryId = X.GetPropertyValue("TypeLibraryId")
        Version = X.GetPropertyValue("Version")
        VersionIndependentProgId = X.GetPropertyValue("VersionIndependentProgId")
    End Sub

    ''' <summary>
    ''' Passes the 26 fields two per line, by position, so the order here must match the writer's
    ''' Write signature exactly.
    ''' </summary>
    Public Function Save(ByVal CMD As CMD_COM) As Boolean
        Return CMD.Write(AppID, AutoConvertToClsid, _
                         AutoTreatAsClsid, Caption, _
                         ComponentId, Control, _
                         DefaultIcon, Description, _
                         InprocHandler, InprocHandler32, _
                         InprocServer, InprocServer32, _
                         Insertable, JavaClass, _
                         LocalServer, LocalServer32, _
                         LongDisplayName, ProgId, _
                         SettingID, ShortDisplayName, _
                         ThreadingModel, ToolBoxBitmap32, _
                         TreatAsClsid, TypeLibraryId, _
                         Version, VersionIndependentProgId)
    End Function
End Class
''' <summary>
''' Holds one Win32_QuickFixEngineering (hotfix) instance as typed fields, converted on assignment
''' in the constructor.
''' </summary>
Class A_Win32_QuickFixEngineering
    Private _
        Caption As String, _
        CSName As String, _
        Description As String, _
        FixComments As String, _
        HotFixID As String, _
        InstallDate As Date, _
        InstalledBy As String, _
        InstalledOn As String, _
        Name As String, _
        ServicePackInEffect As String, _
        Status As String
    ''' <summary>
    ''' InstalledOn is kept as a string, while InstallDate is read from WMI's datetime text. A
    ''' null InstallDate stays Date.MinValue.
    ''' </summary>
    Public Sub New(ByVal x As ManagementObject)
        Caption = x.GetPropertyValue("Caption")
        CSName = x.GetPropertyValue("CSName")
        Description = x.GetPropertyValue("Description")
        FixComments = x.GetPropertyValue("FixComments")
        HotFixID = x.GetPropertyValue("HotFixID")
        InstallDate = WmiDate(x.GetPropertyValue("InstallDate"))
        InstalledBy = x.GetPropertyValue("InstalledBy")
        InstalledOn = x.GetPropertyValue("InstalledOn")
        Name = x.GetPropertyValue("Name")
        ServicePackInEffect = x.GetPropertyValue("ServicePackInEffect")
        Status = x.GetPropertyValue("Status")
    End Sub

    ''' <summary>
    ''' Forwards the eleven fields in declaration order. InstallDate arrives as Date.MinValue when
    ''' WMI had no value, and InstalledOn is passed as whatever text WMI returned.
    ''' </summary>
    Public Function Save(ByVal CMD As CMD_Hotfix) As Boolean
        Return CMD.Write( _
        Caption, _
        CSName, _
        Description, _
        FixComments, _
        HotFixID, _
        InstallDate, _
        InstalledBy, _
        InstalledOn, _
        Name, _
        ServicePackInEffect, _
        Status _
        )
    End Function
End Class
''' <summary>
''' Holds one Win32_SystemDriver instance. On assignment a null becomes False for the Boolean
''' fields, 0 for ExitCode, ServiceSpecificExitCode and TagId, and Nothing for strings. A value that
''' does not fit its field's type throws in the constructor.
''' </summary>
Class A_Win32_SystemDriver
    Private _
        AcceptPause As Boolean, _
        AcceptStop As Boolean, _
        Caption As String, _
        CreationClassName As String, _
        Description As String, _
        DesktopInteract As Boolean, _
        DisplayName As String, _
        ErrorControl As String, _
        ExitCode As UInt32, _
        InstallDate As Date, _
        Name As String, _
        PathName As String, _
        ServiceSpecificExitCode As UInt32, _
        ServiceType As String, _
        Started As Boolean, _
        StartMode As String, _
        StartName As String, _
        State As String, _
        Status As String, _
        SystemCreationClassName As String, _
        SystemName As String, _
        TagId As UInt32
    Public Sub New(ByVal x As ManagementObject)
        AcceptPause = x.GetPropertyValue("AcceptPause")
        AcceptStop = x.GetPropertyValue("AcceptStop")
        Caption = x.GetPropertyValue("Caption")
        CreationClassName = x.GetPropertyValue("CreationClassName")
        Description = x.GetPropertyValue("Description")
        DesktopInteract = x.GetPropertyValue("DesktopInteract")
        DisplayName = x.GetPropertyValue("DisplayName")
        ErrorControl = x.GetPropertyValue("ErrorControl")
        ExitCode = x.GetPropertyValue("ExitCode")
        ' The only field read through WmiDate; every other field is assigned straight from
        ' GetPropertyValue with runtime conversion.
        InstallDate = WmiDate(x.GetPropertyValue("InstallDate"))
        Name = x.GetPropertyValue("Name")
        PathName = x.GetPropertyValue("PathName")
        ServiceSpecificExitCode = x.GetPropertyValue("ServiceSpecificExitCode")
        ServiceType = x.GetPropertyValue("ServiceType")
        Started = x.GetPropertyValue("Started")
        StartMode = x.GetPropertyValue("StartMode")
        StartName = x.GetPropertyValue("StartName")
        State = x.GetPropertyValue("State")
        Status = x.GetPropertyValue("Status")
        SystemCreationClassName = x.GetPropertyValue("SystemCreationClassName")
        SystemName = x.GetPropertyValue("SystemName")
        TagId = x.GetPropertyValue("TagId")
    End Sub

    ''' <summary>
    ''' The 22 arguments are matched to the writer's Write parameters by position only, so adding or
    ''' removing a field means changing this call and that signature together.
    ''' </summary>
    Public Function Save(ByVal CMD As CMD_DRV) As Boolean
        Return CMD.Write(AcceptPause, AcceptStop, Caption, CreationClassName, Description, DesktopInteract,
DisplayName, ErrorControl, ExitCode, InstallDate, Name, PathName,
ServiceSpecificExitCode, ServiceType, Started, StartMode, StartName, State, Status,
SystemCreationClassName, SystemName, TagId)
    End Function
End Class
''' <summary>
''' Holds one Win32_Service instance. It has the same fields and null handling as
''' A_Win32_SystemDriver, plus CheckPoint, ProcessId and WaitHint, which become 0 when WMI reports
''' null.
''' </summary>
Class A_Win32_Service
    Private _
        AcceptPause As Boolean, _
        AcceptStop As Boolean, _
        Caption As String, _
        CheckPoint As UInt32, _
        CreationClassName As String, _
        Description As String, _
        DesktopInteract As Boolean, _
        DisplayName As String, _
        ErrorControl As String, _
        ExitCode As UInt32, _
        InstallDate As Date, _
        Name As String, _
        PathName As String, _
        ProcessId As UInt32, _
        ServiceSpecificExitCode As UInt32, _
        ServiceType As String, _
        Started As Boolean, _
        StartMode As String, _
        StartName As String, _
        State As String, _
        Status As String, _
        SystemCreationClassName As String, _
        SystemName As String, _
        TagId As UInt32, _
        WaitHint As UInt32

    Public Sub New(ByVal x As ManagementObject)
        AcceptPause = x.GetPropertyValue("AcceptPause")
        AcceptStop = x.GetPropertyValue("AcceptStop")
        Caption = x.GetPropertyValue("Caption")
        CheckPoint = x.GetPropertyValue("CheckPoint")
        CreationClassName = x.GetPropertyValue("CreationClassName")
        Description = x.GetPropertyValue("Description")
        DesktopInteract = x.GetPropertyValue("DesktopInteract")
        DisplayName = x.GetPropertyValue("DisplayName")
        ErrorControl = x.GetPropertyValue("ErrorControl")
        ExitCode = x.GetPropertyValue("ExitCode")
        InstallDate = WmiDate(x.GetPropertyValue("InstallDate"))
        Name = x.GetPropertyValue("Name")
        PathName = x.GetPropertyValue("PathName")
        ProcessId = x.GetPropertyValue("ProcessId")
        ServiceSpecificExitCode = x.GetPropertyValue("ServiceSpecificExitCode")
        ServiceType = x.GetPropertyValue("ServiceType")
        Started = x.GetPropertyValue("Started")
        StartMode = x.GetPropertyValue("StartMode")
        StartName = x.GetPropertyValue("StartName")
        State = x.GetPropertyValue("State")
        Status = x.GetPropertyValue("Status")
        SystemCreationClassName = x.GetPropertyValue("SystemCreationClassName")
        SystemName = x.GetPropertyValue("SystemName")
        TagId = x.GetPropertyValue("TagId")
        WaitHint = x.GetPropertyValue("WaitHint")
    End Sub

    ''' <summary>
    ''' Forwards the 25 fields positionally, with CheckPoint after Caption and ProcessId after
    ''' PathName. This ordering differs from the driver's Save, so the two writers' signatures
    ''' cannot be shared as they stand.
    ''' </summary>
    Public Function Save(ByVal CMD As CMD_Serv) As Boolean
        Return CMD.Write(AcceptPause, AcceptStop, Caption, CheckPoint, CreationClassName, Description, _
                         DesktopInteract, DisplayName, ErrorControl, ExitCode, InstallDate, Name, _
                         PathName, ProcessId, ServiceSpecificExitCode, ServiceType, Started, StartMode, _
                         StartName, State, Status, SystemCreationClassName, SystemName, TagId, WaitHint)

    End Function
End Class
''' <summary>
''' Holds the shared WMI value conversion that the holder classes call from their constructors.
''' </summary>
Module WmiValues
    ''' <summary>
    ''' WMI gives a datetime as text (yyyyMMddHHmmss.ffffff and the offset from UTC); a null one
    ''' stays Date.MinValue.
    ''' </summary>
    Function WmiDate(ByVal Value As Object) As Date
        ' ManagementDateTimeConverter cannot take a null, so the missing case is handled first.
        ' Date.MinValue then serves as the marker that CMD_Soft.Write swaps for its fallback.
        If Value Is Nothing Then Return Date.MinValue
        ' The text is converted to a local DateTime using the UTC offset it carries. Text not in
        ' WMI's datetime format throws, and that propagates out of the calling constructor.
        Return ManagementDateTimeConverter.ToDateTime(Value)
    End Function
End Module
