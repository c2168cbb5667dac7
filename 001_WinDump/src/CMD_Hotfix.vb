' Inserts one installed-update record per call into MyHotfix through a reusable parameterized
' command. The constructor attaches the connection and run number, and Write fills the values and
' executes. Unlike CMD_COM and CMD_DRV, this class writes [ToLast] as the literal 0 instead of
' looking it up from earlier rows.
Imports System.Data.SqlClient
Class CMD_Hotfix
    ''' <summary>
    ''' The SELECT list holds the constant 0 for [ToLast], so no parameter exists for that column.
    ''' Date and Num come from the class itself, and the other eleven values come from Write's
    ''' arguments.
    ''' </summary>
    Private CMD_H As New SqlCommand("INSERT [MyHotfix](" & _
"[Caption] ,[CSName] ,[Description] ,[FixComments] ,[HotFixID] ,[InstallDate] ,[InstalledBy] ,[InstalledOn]" & _
",[Name] ,[ServicePackInEffect] ,[Status] ,[Date] ,[ToLast] ,[Num])" & _
"SELECT @Caption, @CSName, @Description, @FixComments, @HotFixID, @InstallDate, @InstalledBy, @InstalledOn, @Name, @ServicePackInEffect, @Status, @Date, 0, @Num")
    Private Caption_H As New SqlParameter("@Caption", SqlDbType.NVarChar)
    Private CSName_H As New SqlParameter("@CSName", SqlDbType.NVarChar)
    Private Description_H As New SqlParameter("@Description", SqlDbType.NVarChar)
    Private FixComments_H As New SqlParameter("@FixComments", SqlDbType.NVarChar)
    Private HotFixID_H As New SqlParameter("@HotFixID", SqlDbType.NVarChar)
    Private InstallDate_H As New SqlParameter("@InstallDate", SqlDbType.DateTime)
    Private InstalledBy_H As New SqlParameter("@InstalledBy", SqlDbType.NVarChar)
    ''' <summary>
    ''' InstalledOn is stored as NVarChar text, while InstallDate is a DateTime. The two columns are
    ''' filled independently and nothing reconciles them.
    ''' </summary>
    Private InstalledOn_H As New SqlParameter("@InstalledOn", SqlDbType.NVarChar)
    Private Name_H As New SqlParameter("@Name", SqlDbType.NVarChar)
    Private ServicePackInEffect_H As New SqlParameter("@ServicePackInEffect", SqlDbType.NVarChar)
    Private Status_H As New SqlParameter("@Status", SqlDbType.NVarChar)
    Private Date_H As New SqlParameter("@Date", SqlDbType.DateTime)
    Private Num_H As New SqlParameter("@Num", SqlDbType.Int)

    ''' <summary>
    ''' CN must be open before Write is called. Num is fixed for all rows this instance writes.
    ''' </summary>
    Public Sub New(ByVal CN As SqlConnection, ByVal Num As Integer)
        CMD_H.Connection = CN
        CMD_H.Parameters.Add(Caption_H)
        CMD_H.Parameters.Add(CSName_H)
        CMD_H.Parameters.Add(Description_H)
        CMD_H.Parameters.Add(FixComments_H)
        CMD_H.Parameters.Add(HotFixID_H)
        CMD_H.Parameters.Add(InstallDate_H)
        CMD_H.Parameters.Add(InstalledBy_H)
        CMD_H.Parameters.Add(InstalledOn_H)
        CMD_H.Parameters.Add(Name_H)
        CMD_H.Parameters.Add(ServicePackInEffect_H)
        CMD_H.Parameters.Add(Status_H)
        CMD_H.Parameters.Add(Date_H)
        CMD_H.Parameters.Add(Num_H)
        Num_H.Value = Num
    End Sub
    Public Function Write(ByVal Caption As String, _
                          ByVal CSName As String, _
                          ByVal Description As String, _
                          ByVal FixComments As String, _
                          ByVal HotFixID As String, _
                          ByVal InstallDate As Date, _
                          ByVal InstalledBy As String, _
                          ByVal InstalledOn As String, _
                          ByVal Name As String, _
                          ByVal ServicePackInEffect As String, _
                          ByVal Status As String) As Boolean
        Caption_H.Value = Caption
        CSName_H.Value = CSName
        Description_H.Value = Description
        FixComments_H.Value = FixComments
        HotFixID_H.Value = HotFixID
        ' Applies the same 1900 substitution as CMD_DRV, so an unset InstallDate does not overflow
        ' the DATETIME range.
        InstallDate_H.Value = IIf(InstallDate = Date.MinValue, #1/1/1900#, InstallDate)
        InstalledBy_H.Value = InstalledBy
        InstalledOn_H.Value = InstalledOn
        Name_H.Value = Name
        ServicePackInEffect_H.Value = ServicePackInEffect
        Status_H.Value = Status
        Date_H.Value = Now
        ' Any of the ten string arguments passed as Nothing becomes a single space. For example, a
        ' hotfix with no FixComments stores a space in that column.
        For Each parameter As SqlParameter In CMD_H.Parameters
            If parameter.Value Is Nothing And parameter.DbType = DbType.String Then
                parameter.Value = " "
            End If
        Next
        ' Returns False after printing the error and waiting for Enter. The caller decides whether
        ' to keep writing further rows.
        Try
            CMD_H.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Console.WriteLine("Не удалось выполнить запись. " & ex.Message)
            Console.ReadLine()
            Return False
        End Try
    End Function

End Class
