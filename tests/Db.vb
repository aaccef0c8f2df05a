Imports System.Configuration
Imports MySqlConnector

' The tests share one database, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Db
    ' Empties the tables the jobs read and write, and points the program at the stand-in database.
    Sub Reset()
        ' UIProxy keeps the address in a shared field that only this call fills, so it has to run
        ' before any job.
        TMS.GUI.LogixConnector.UIProxy.SetServerAddress()
        For Each table In {"S_CONTRACT", "S_CONTRACT_RULE", "IFM_PRE_LIST", "IFM_JOB_TRANS", "S_AUTO_LOG", "S_API_ADDRESS", "S_SQL_PLAN", "S_SQL_LOG", "S_ERROR"}
            Exec("delete from " & table)
        Next
        ' AddShipment defaults to TRANS_ID 1, so shipments belong to 承运商甲 unless transId 2 (承运商乙)
        ' is given.
        Insert("IFM_JOB_TRANS", "TRANS_ID", 1, "GROUP_NAME", "承运商甲", "TRANS_DATE", New Date(2026, 6, 1))
        Insert("IFM_JOB_TRANS", "TRANS_ID", 2, "GROUP_NAME", "承运商乙", "TRANS_DATE", New Date(2026, 6, 1))
    End Sub

    Function Query(ByVal sql As String, ParamArray values As Object()) As DataTable
        Dim table As New DataTable()
        Using conn As New MySqlConnection(ConfigurationManager.AppSettings("ServerAddress")), cmd As New MySqlCommand(sql, conn)
            conn.Open()
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            table.Load(cmd.ExecuteReader())
        End Using
        Return table
    End Function

    Sub Exec(ByVal sql As String, ParamArray values As Object())
        Query(sql, values)
    End Sub

    Function Value(ByVal sql As String, ParamArray values As Object()) As String
        ' A query with no rows throws at Rows(0). A NULL result, such as group_concat over no
        ' rows, reads as "" because DBNull.ToString gives an empty string.
        Return Query(sql, values).Rows(0)(0).ToString()
    End Function

    ' Inserts one row from column name and value pairs.
    Sub Insert(ByVal table As String, ParamArray pairs As Object())
        ' Any odd trailing element is dropped by the \ 2. For example ("A", 1, "B", 2) gives
        ' "insert into T (A, B) values (@p0, @p1)" with 1 and 2 bound.
        Dim names = Enumerable.Range(0, pairs.Length \ 2).Select(Function(i) pairs(2 * i)).ToArray()
        Dim values = Enumerable.Range(0, pairs.Length \ 2).Select(Function(i) pairs(2 * i + 1)).ToArray()
        Exec("insert into " & table & " (" & String.Join(", ", names) & ") values (" &
             String.Join(", ", Enumerable.Range(0, names.Length).Select(Function(i) "@p" & i)) & ")", values)
    End Sub

    ' An approved automatic contract for 2026: receivable (arAp 0) with a customer, payable (1) with a supplier.
    Sub AddContract(ByVal id As Integer, ByVal arAp As Integer, ByVal party As String, ByVal brand As String)
        ' The contract runs from 1 January to 31 December 2026, which covers the 2026-06-01
        ' TRANS_DATE of both carriers.
        Insert("S_CONTRACT", "CONTRACT_ID", id, "AR_AP", arAp, "B_AUTO", 1, "STATUS", "已审核", If(arAp = 0, "CUSTOMER", "SUPPLIER"), party,
               "BRAND", brand, "BEGIN_DATE", New Date(2026, 1, 1), "END_DATE", New Date(2026, 12, 31))
    End Sub

    ' A rule whose amounts all equal amount; polColumn and delColumn name the place columns its levels read.
    Sub AddRule(ByVal id As Integer, ByVal contractId As Integer, ByVal brand As String, ByVal model As String, ByVal polLevel As String, ByVal polColumn As String, ByVal pol As String,
                ByVal delLevel As String, ByVal delColumn As String, ByVal del As String, ByVal amount As Decimal, Optional ByVal customer As String = Nothing)
        ' The place columns are passed as names, so each rule fills one origin and one destination
        ' column. For example "市", "POL_CITY", "上海市" sets POL_LEVEL to 市 and POL_CITY to 上海市. All
        ' six amount fields share one value.
        Insert("S_CONTRACT_RULE", "RULE_ID", id, "CONTRACT_ID", contractId, "CUSTOMER", customer, "BRAND", brand, "CAR_MODEL", model, "POL_LEVEL", polLevel, polColumn, pol,
               "DEL_LEVEL", delLevel, delColumn, del, "AR_AMOUNT", amount, "PRICE_HS", amount, "PRICE_BHS", amount, "ESTIMATE_VALUE", amount, "AP_AMOUNT", amount, "ESTIMATE_VALUE2", amount)
    End Sub

    Sub AddShipment(ByVal carId As Integer, ByVal customer As String, ByVal brand As String, ByVal model As String, ByVal pol As String, ByVal del As String,
                    ByVal fromCity As String, ByVal toCity As String, Optional ByVal transId As Integer = 1)
        ' The VIN is built from the car id, for example car 1 gets VIN1, which the S_AUTO_LOG
        ' checks expect.
        Insert("IFM_PRE_LIST", "CAR_ID", carId, "VIN", "VIN" & carId, "TRANS_ID", transId, "CUSTOMER", customer, "BRAND", brand, "CAR_MODEL", model,
               "POL", pol, "DEL", del, "FROM_CITY", fromCity, "TO_CITY", toCity)
    End Sub

    ' Caches the district, city and province of the addresses the tests use in S_API_ADDRESS.
    Sub CacheAddresses()
        ' Each entry is address|district|city|province; city-level names leave the district empty.
        ' INTER_ID runs from 9000 (上海安亭) to 9009 (杭州).
        Dim places = {"上海安亭|嘉定区|上海市|上海市", "上海||上海市|上海市", "苏州工业园区|吴中区|苏州市|江苏省", "苏州||苏州市|江苏省", "北京||北京市|北京市",
                      "成都武侯|武侯区|成都市|四川省", "成都||成都市|四川省", "宁波北仑|北仑区|宁波市|浙江省", "宁波||宁波市|浙江省", "杭州||杭州市|浙江省"}
        For i = 0 To places.Length - 1
            Dim parts = places(i).Split("|"c)
            Insert("S_API_ADDRESS", "INTER_ID", 9000 + i, "ADDRESS", parts(0), "QU", parts(1), "CITY", parts(2), "SHEN", parts(3))
        Next
    End Sub

    ''' <summary>
    ''' Rereads the row each time, so it shows what the jobs wrote. An unknown car id throws at
    ''' Rows(0).
    ''' </summary>
    Function Shipment(ByVal carId As Integer) As DataRow
        Return Query("select * from IFM_PRE_LIST where CAR_ID = @p0", carId).Rows(0)
    End Function
End Module
