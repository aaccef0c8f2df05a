Imports System.IO

Public Class PlanTests
    Public Sub New()
        Reset()
    End Sub

    ' The statements run in SEQ order, empty ones are skipped, each one run is logged, and a failing
    ' one stops the rest of the pass.
    <Fact>
    Public Sub SqlPlanRunsInOrderAndLogs()
        Insert("S_SQL_PLAN", "PLAN_ID", 1, "SEQ", 2, "PLAN_SQL", "update IFM_JOB_TRANS set GROUP_NAME = GROUP_NAME || 'b' where TRANS_ID = 1")
        Insert("S_SQL_PLAN", "PLAN_ID", 2, "SEQ", 1, "PLAN_SQL", "update IFM_JOB_TRANS set GROUP_NAME = 'a' where TRANS_ID = 1")
        Insert("S_SQL_PLAN", "PLAN_ID", 3, "SEQ", 3, "PLAN_SQL", "")
        Insert("S_SQL_PLAN", "PLAN_ID", 4, "SEQ", 4, "PLAN_SQL", "update NO_SUCH_TABLE set A = 1")
        Insert("S_SQL_PLAN", "PLAN_ID", 5, "SEQ", 5, "PLAN_SQL", "update IFM_JOB_TRANS set GROUP_NAME = 'c' where TRANS_ID = 1")

        Assert.ThrowsAny(Of Exception)(Sub() Module1.exeSQLplan())

        Assert.Equal("ab", Value("select GROUP_NAME from IFM_JOB_TRANS where TRANS_ID = 1"))
        Assert.Equal("update IFM_JOB_TRANS set GROUP_NAME = 'a' where TRANS_ID = 1;update IFM_JOB_TRANS set GROUP_NAME = GROUP_NAME || 'b' where TRANS_ID = 1",
                     Value("select group_concat(MY_SQL order by INTER_ID separator ';') from S_SQL_LOG"))
    End Sub

    ' Started as the program starts, with the map service not answering: both pricing passes record
    ' their failure, the province refresh fails, and the SQL plan still runs.
    <Fact>
    Public Sub MainRunsEveryStep()
        CacheAddresses()
        Exec("alter table IFM_PRE_LIST drop column if exists FROM_SHEN")
        AddContract(1, 0, "客户A", "大众")
        AddContract(2, 1, "承运商甲", "大众")
        AddShipment(1, "客户A", "大众", "朗逸", "上海安亭", "北京", "火星", "北京")
        Insert("S_SQL_PLAN", "PLAN_ID", 1, "SEQ", 1, "PLAN_SQL", "update IFM_JOB_TRANS set GROUP_NAME = 'a' where TRANS_ID = 1")
        Dim config = Path.GetTempFileName()
        File.WriteAllText(config, File.ReadAllText(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile).Replace("http://127.0.0.1:8078", "http://127.0.0.1:1"))
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Dim program = AppDomain.CreateDomain("CTMStimer", Nothing, New AppDomainSetup With {.ApplicationBase = dir, .ConfigurationFile = config})
        program.ExecuteAssembly(Path.Combine(dir, "CTMStimer.exe"))
        AppDomain.Unload(program)

        Assert.Equal("1,1", Value("select sum(case when MESSAGE like '客户合同%' then 1 end) || ',' || sum(case when MESSAGE like '供应商合同%' then 1 end) from S_ERROR"))
        Assert.Equal("0", Value("select count(*) from USER_TAB_COLUMNS where COLUMN_NAME = 'FROM_SHEN'"))
        Assert.Equal("a", Value("select GROUP_NAME from IFM_JOB_TRANS where TRANS_ID = 1"))
        Assert.Equal("1", Value("select count(*) from S_SQL_LOG"))
    End Sub
End Class
