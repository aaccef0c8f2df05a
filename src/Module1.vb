Imports TMS.GUI.LogixConnector
Imports System.Data
Imports CTMS.Common.CommonHelper

Module Module1
    ''' <summary>
    ''' ds, dt and currContractID are shared across calls. RunData or RunData2 rebuilds dt for the
    ''' current contract, and UpdateUnitRate or UpdateUnitRateAp reads the columns added there. Each
    ''' pricing routine must therefore run right after its matching RunData, before the next
    ''' contract replaces ds and dt.
    ''' </summary>
    Dim ds As DataSet
    ''' <summary>
    ''' dt's column set depends on which routine built it. RunData adds UNIT_RATE, PRICE_HS,
    ''' PRICE_BHS, ESTIMATE_VALUE and CONTRACT_ID. RunData2 adds UNIT_RATE_AP, ESTIMATE_VALUE2 and
    ''' CONTRACT_ID2, plus a GROUP_NAME key column. Pairing a builder with the other pass's pricing
    ''' routine fails at the first lookup of a missing column by name.
    ''' </summary>
    Dim dt As DataTable
    ''' <summary>
    ''' Holds the CONTRACT_ID of the contract being priced, as text. RunData and RunData2 splice it
    ''' unquoted after "CONTRACT_ID =" in their table filters and store it into Integer columns, so
    ''' it has to be numeric text.
    ''' </summary>
    Dim currContractID As String
    ''' <summary>
    ''' Each step has its own Try, so a failure in one step does not stop the later ones. Province
    ''' refresh and the SQL plan run only after both pricing passes.
    ''' </summary>
    Sub Main()

        ' The server address is set before any other UIProxy call. If this throws, the message is
        ' only printed and the later steps still attempt their own calls.
        Try
            UIProxy.SetServerAddress()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
        Try
            ' exeFreightAR catches its own exceptions and records them in s_error. This outer
            ' handler therefore sees an exception only when that error insert itself fails. The
            ' same holds for exeFreightAP below.
            exeFreightAR()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
        Try
            exeFreightAP()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
        Try
            ' Every address that getApiAddress looked up and cached during pricing is already in
            ' S_API_ADDRESS by now. This step therefore queries only cities that are still missing
            ' from the cache.
            getProvince()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
        Try
            ' The plan statements run after getProvince has rewritten FROM_SHEN and SHEN, so any
            ' statement that reads those columns sees the values from this run.
            exeSQLplan()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Doubles single quotes for use inside a SQL string literal. For example, O'Brien becomes
    ''' O''Brien. Nothing yields "".
    ''' </summary>
    Private Function SqlStr(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function
    ''' <summary>
    ''' Writes one audit row into S_SQL_LOG holding the text of a statement that exeSQLplan has just
    ''' executed. The row is built on an empty query result so it has the table's real column
    ''' layout, and it is then saved through UpdateDataSet.
    ''' </summary>
    Private Sub exeLog(ByVal sql As String)
        ' This local ds shadows the module-level ds, so logging never replaces the DataSet the
        ' pricing routines share and never adds rows to it.
        Dim ds As DataSet
        ' 1=0 returns no rows, only the column layout, so NewRow gets the columns of S_SQL_LOG.
        ds = UIProxy.ExecuteQuery("CommonBiz", "GetDataBySql", New Object() {"select * from S_SQL_LOG where 1=0"})
        ' The generic query result is named S_SQL_LOG before the save, so the DataSet passed to
        ' UpdateDataSet carries the log table's name.
        ds.Tables(0).TableName = "S_SQL_LOG"
        Dim dr As DataRow = ds.Tables(0).NewRow()
        ' Each log row takes a fresh key from GetPKID. The error and cache inserts elsewhere use
        ' the PK_ID sequence instead.
        dr("INTER_ID") = UIProxy.GetPKID()
        ' CREATE_DATE comes from this machine's clock, whereas the S_AUTO_LOG rows written in
        ' UpdateUnitRate take their time from GetAppServerDateTime.
        dr("CREATE_DATE") = Date.Now
        dr("MY_SQL") = sql
        ds.Tables(0).Rows.Add(dr)
        UIProxy.UpdateDataSet(ds)
    End Sub
    ''' <summary>
    ''' Runs the stored statements in SEQ order and skips empty PLAN_SQL values. If one statement
    ''' throws, the remaining ones are not run in this pass.
    ''' </summary>
    Public Sub exeSQLplan()
        ' This is also a local DataSet, so reading the plan leaves the module-level ds untouched.
        Dim ds As DataSet
        ' The 1=1 condition keeps every plan row, and the appended ORDER BY seq sets the run
        ' order.
        ds = UIProxy.GetDataSet("S_SQL_PLAN", " and 1=1 order by seq")
        For Each dr As DataRow In ds.Tables(0).Rows

            ' A NULL PLAN_SQL also reads as an empty string through ToString, so null entries and
            ' empty entries are both skipped without being logged.
            If Not dr("PLAN_SQL").ToString = "" Then
                ' The statement is executed before it is logged, so exeLog records only statements
                ' whose ExeSql call returned. A statement that throws leaves no S_SQL_LOG row.
                UIProxy.ExeSql(dr("PLAN_SQL").ToString)
                exeLog(dr("PLAN_SQL").ToString)
            End If


        Next
    End Sub
    ''' <summary>
    ''' Prices payable freight. For each approved automatic payable contract that has a SUPPLIER, it
    ''' gathers the contract's unsettled shipments and builds combos from them. RunData2 prices the
    ''' combos, and UpdateUnitRateAp writes the amounts and log rows. Contracts pass one at a time
    ''' through the shared ds, dt and currContractID.
    ''' </summary>
    Public Sub exeFreightAP()
        Try

            ' Only automatic payable contracts with the status literal shown and both dates set are
            ' processed. AR_AP = 1 selects payable contracts here, and exeFreightAR uses AR_AP = 0.
            Dim sql As String = "select * from S_CONTRACT WHERE B_AUTO =1 AND AR_AP = 1 and status = '已审核' and BEGIN_DATE is not null and END_DATE IS NOT NULL"
            Dim ds_contract As DataSet = UIProxy.ExecuteQuery("CommonBiz", "GetDataBySql", New Object() {sql})
            For Each dr As DataRow In ds_contract.Tables(0).Rows
                ' The contract's SUPPLIER is compared below with IFM_JOB_TRANS.GROUP_NAME, so only
                ' shipments handled by that group are collected for this contract.
                Dim group_name As String = dr("SUPPLIER").ToString
                If group_name = "" Then
                    'the group_name is null, then  jump this contract
                Else

                    ' This must be set before RunData2 runs. RunData2 reads currContractID to load
                    ' the contract and its rules, and to stamp CONTRACT_ID2.
                    currContractID = dr("CONTRACT_ID").ToString

                    '运费相关的装车 
                    Dim sql2 = "  and ifm_pre_list.AP_id is null and ifm_pre_list.trans_id is not null " & _
                        "  and IFM_JOB_TRANS.GROUP_NAME = '" & SqlStr(group_name) & "' " & _
                            " and to_char(IFM_JOB_TRANS.TRANS_DATE,'yyyy-MM-dd')>='" & Convert.ToDateTime(dr("BEGIN_DATE").ToString).ToString("yyyy-MM-dd") & "' " & _
                        " and to_char(IFM_JOB_TRANS.TRANS_DATE,'yyyy-MM-dd')<='" & Convert.ToDateTime(dr("END_DATE").ToString).ToString("yyyy-MM-dd") & "' "

                    ' The base grid query is stored in grid_biz_type under the payable literal
                    ' shown. sql2 refers to ifm_pre_list and IFM_JOB_TRANS, so that stored query
                    ' has to expose both tables under these names.
                    Dim sql1 As String = UIProxy.GetSingleValBySQL("select BIZ_SQL from grid_biz_type where biz_type = '供应商运费结算'")
                    ' ds is replaced for every contract. Its shipment table must be named
                    ' IFM_PRE_LIST, because UpdateUnitRateAp looks it up by that name.
                    ds = getGridData(sql1, sql2, "IFM_PRE_LIST")
                    ' The empty S_AUTO_LOG table is merged in after the grid data. IFM_PRE_LIST
                    ' therefore stays at index 0, which RunData and RunData2 read as Tables(0).
                    ' UpdateUnitRate adds its log rows to this table so they go out in the same
                    ' UpdateDataSet call.
                    ds.Merge(UIProxy.GetDataSet("S_AUTO_LOG", " and 1=0").Tables(0))
                    ' Prints the number of shipments collected for this contract.
                    Console.WriteLine("ap 合同" & ds.Tables(0).Rows.Count)
                    ' RunData2 rebuilds dt from this contract's ds, and UpdateUnitRateAp then
                    ' copies dt's prices back onto ds and saves. With the calls reversed,
                    ' UpdateUnitRateAp would read the dt left by the previous contract, or an
                    ' unset dt on the first one.
                    RunData2()
                    UpdateUnitRateAp()
                End If

            Next

        Catch ex As Exception
            Console.WriteLine(ex.Message)
            ' The whole contract loop sits inside this one Try, so an exception ends the pass for
            ' all remaining contracts. RunData2 catches its own errors, so whatever reaches here
            ' comes from the queries, getGridData, the date conversions or UpdateUnitRateAp. The
            ' message is escaped with SqlStr before it goes into the insert.
            UIProxy.ExeSql("insert into s_error values(PK_ID.NEXTVAL,SYSDATE,'" & SqlStr(ex.Message) & "')")
        End Try



    End Sub
    ''' <summary>
    ''' Prices receivable freight with the same per-contract steps as exeFreightAP. It selects
    ''' contracts with AR_AP = 0 and a CUSTOMER, and matches shipments on ifm_pre_list.customer that
    ''' have no tax_id yet. Pricing goes through RunData and UpdateUnitRate.
    ''' </summary>
    Public Sub exeFreightAR()
        Try

            Dim sql As String = "select * from S_CONTRACT WHERE B_AUTO =1 AND AR_AP = 0 and status = '已审核' and BEGIN_DATE is not null and END_DATE IS NOT NULL"
            Dim ds_contract As DataSet = UIProxy.ExecuteQuery("CommonBiz", "GetDataBySql", New Object() {sql})
            For Each dr As DataRow In ds_contract.Tables(0).Rows
                Dim client_name As String = dr("CUSTOMER").ToString
                If client_name = "" Then
                    'the client_name is null, then  jump this contract
                Else

                    ' RunData reads currContractID for its contract and rule queries and writes it
                    ' into CONTRACT_ID, so it has to be set before that call.
                    currContractID = dr("CONTRACT_ID").ToString

                    '运费相关的装车 
                    Dim sql2 = "  and ifm_pre_list.tax_id is null and ifm_pre_list.trans_id is not null " & _
                        "  and ifm_pre_list.customer = '" & SqlStr(client_name) & "' " & _
                            " and to_char(IFM_JOB_TRANS.TRANS_DATE,'yyyy-MM-dd')>='" & Convert.ToDateTime(dr("BEGIN_DATE").ToString).ToString("yyyy-MM-dd") & "' " & _
                        " and to_char(IFM_JOB_TRANS.TRANS_DATE,'yyyy-MM-dd')<='" & Convert.ToDateTime(dr("END_DATE").ToString).ToString("yyyy-MM-dd") & "' "

                    ' The receivable pass reads a different stored grid query, under the biz_type
                    ' literal shown here.
                    Dim sql1 As String = UIProxy.GetSingleValBySQL("select BIZ_SQL from grid_biz_type where biz_type = '运费结算'")
                    ds = getGridData(sql1, sql2, "IFM_PRE_LIST")
                    ds.Merge(UIProxy.GetDataSet("S_AUTO_LOG", " and 1=0").Tables(0))
                    ' Prints the shipment count without a label, unlike the payable pass.
                    Console.WriteLine(ds.Tables(0).Rows.Count)
                    RunData()
                    UpdateUnitRate()

                End If

            Next

        Catch ex As Exception
            Console.WriteLine(ex.Message)
            ' As in the payable pass, one exception ends the loop for the remaining receivable
            ' contracts. RunData handles its own errors, so this catch sees failures from the
            ' queries, getGridData, the date conversions or UpdateUnitRate.
            UIProxy.ExeSql("insert into s_error values(PK_ID.NEXTVAL,SYSDATE,'" & SqlStr(ex.Message) & "')")
        End Try


    End Sub

    ''' <summary>
    ''' Copies the prices RunData found for each combo onto every IFM_PRE_LIST shipment with the
    ''' same seven key fields. It adds an S_AUTO_LOG row for each shipment it changes, then saves ds
    ''' in one UpdateDataSet call. Each priced combo scans all shipments, so the work grows with the
    ''' number of combos times the number of shipments.
    ''' </summary>
    Sub UpdateUnitRate()


        ' dt must be the table RunData built for this same ds. Its price columns are the source of
        ' every value written below.
        For Each dr_temp As DataRow In dt.Rows
            ' Val returns 0 for an empty string and stops at the first non-numeric character. For
            ' example, Val("") is 0 and Val("12abc") is 12. Combos that RunData left unpriced have
            ' all four columns empty, so they are skipped.
            If Val(dr_temp("UNIT_RATE").ToString) > 0 OrElse Val(dr_temp("PRICE_HS").ToString) > 0 OrElse Val(dr_temp("PRICE_BHS").ToString) > 0 OrElse Val(dr_temp("ESTIMATE_VALUE").ToString) > 0 Then

                ' The shipment table is found by name rather than by index, so the S_AUTO_LOG
                ' table merged into ds is never scanned here.
                For Each dr As DataRow In ds.Tables("IFM_PRE_LIST").Rows

                    ' ToString turns DBNull into an empty string, so a null key field on the
                    ' shipment matches a null or empty field on the combo. These are the same
                    ' seven fields RunData used to build its distinct combos.
                    If dr("CUSTOMER").ToString = dr_temp("CUSTOMER").ToString AndAlso dr("BRAND").ToString = dr_temp("BRAND").ToString AndAlso dr("CAR_MODEL").ToString = dr_temp("CAR_MODEL").ToString AndAlso dr("POL").ToString = dr_temp("POL").ToString AndAlso dr("FROM_CITY").ToString = dr_temp("FROM_CITY").ToString AndAlso dr("TO_CITY").ToString = dr_temp("TO_CITY").ToString AndAlso dr("DEL").ToString = dr_temp("DEL").ToString Then
                        Dim flag As Boolean = False
                        ' Each price field is filled only when it is empty on the shipment, so
                        ' prices already present are never overwritten and a rerun leaves priced
                        ' shipments as they are. FREIGHT_POL, FREIGHT_DEL and CONTRACT_ID are
                        ' rewritten whenever any one field is filled.
                        If dr("UNIT_RATE").ToString = "" AndAlso dr_temp("UNIT_RATE").ToString <> "" Then
                            dr("UNIT_RATE") = dr_temp("UNIT_RATE")
                            dr("FREIGHT_POL") = dr_temp("F_POL")
                            dr("FREIGHT_DEL") = dr_temp("F_DEL")
                            ' CONTRACT_ID comes from the combo, where RunData stored
                            ' currContractID, so it names the contract that produced the price.
                            dr("CONTRACT_ID") = dr_temp("CONTRACT_ID")
                            flag = True
                        End If
                        If dr("PRICE_HS").ToString = "" AndAlso dr_temp("PRICE_HS").ToString <> "" Then
                            dr("PRICE_HS") = dr_temp("PRICE_HS")
                            dr("FREIGHT_POL") = dr_temp("F_POL")
                            dr("FREIGHT_DEL") = dr_temp("F_DEL")
                            dr("CONTRACT_ID") = dr_temp("CONTRACT_ID")
                            flag = True
                        End If
                        If dr("PRICE_BHS").ToString = "" AndAlso dr_temp("PRICE_BHS").ToString <> "" Then
                            dr("PRICE_BHS") = dr_temp("PRICE_BHS")
                            dr("FREIGHT_POL") = dr_temp("F_POL")
                            dr("FREIGHT_DEL") = dr_temp("F_DEL")
                            dr("CONTRACT_ID") = dr_temp("CONTRACT_ID")
                            flag = True
                        End If
                        If dr("ESTIMATE_VALUE").ToString = "" AndAlso dr_temp("ESTIMATE_VALUE").ToString <> "" Then
                            dr("ESTIMATE_VALUE") = dr_temp("ESTIMATE_VALUE")
                            dr("FREIGHT_POL") = dr_temp("F_POL")
                            dr("FREIGHT_DEL") = dr_temp("F_DEL")
                            dr("CONTRACT_ID") = dr_temp("CONTRACT_ID")
                            flag = True
                        End If
                        ' One log row is added for each shipment and matching combo whenever any
                        ' field was filled.
                        If flag Then
                            Dim dr_new As DataRow = ds.Tables("S_AUTO_LOG").NewRow
                            ' Each log row gets its own key from GetPKID. CREATE_DATE below comes
                            ' from GetAppServerDateTime rather than from this machine's clock.
                            dr_new("INTER_ID") = UIProxy.GetPKID
                            dr_new("CAR_ID") = dr("CAR_ID")
                            dr_new("CREATE_DATE") = UIProxy.GetAppServerDateTime
                            dr_new("CONTRACT_ID") = dr_temp("CONTRACT_ID")
                            dr_new("RULE_POL") = dr_temp("F_POL")
                            dr_new("RULE_DEL") = dr_temp("F_DEL")
                            ' AR_AP 0 marks the log row as receivable, matching the AR_AP = 0
                            ' filter that selected the contract.
                            dr_new("AR_AP") = 0
                            ' AMOUNT is always taken from PRICE_HS, even when the field that
                            ' triggered the log row was UNIT_RATE, PRICE_BHS or ESTIMATE_VALUE.
                            dr_new("AMOUNT") = dr_temp("PRICE_HS")
                            ' CAR_ID and VIN come from the shipment, while RULE_POL and RULE_DEL
                            ' come from the combo. Each log row therefore ties one vehicle to the
                            ' origin and destination values that priced it.
                            dr_new("VIN") = dr("VIN")
                            ds.Tables("S_AUTO_LOG").Rows.Add(dr_new)
                        End If

                    End If
                Next

            End If
        Next

        ' AcceptChanges runs only after a successful save. After a failed save the changes stay
        ' pending in ds.
        If UIProxy.UpdateDataSet(ds) Then
            ds.AcceptChanges()
        End If

    End Sub
    ''' <summary>
    ''' Payable counterpart of UpdateUnitRate. It reads the dt built by RunData2 and matches
    ''' shipments on eight fields, GROUP_NAME included. It fills UNIT_RATE_AP and ESTIMATE_VALUE2
    ''' where they are empty and records the rule's origin, destination and contract in the columns
    ''' ending in 2. Each change is logged with AR_AP 1, and ds is saved once at the end.
    ''' </summary>
    Sub UpdateUnitRateAp()

        For Each row As DataRow In dt.Rows
            ' Val treats an empty cell as 0, so a combo that no supplier rule priced fails both
            ' tests and is skipped. A combo priced at exactly 0 on both amounts is skipped as
            ' well.
            If Val(row("UNIT_RATE_AP").ToString) > 0 OrElse Val(row("ESTIMATE_VALUE2").ToString) > 0 Then
                For Each dr As DataRow In ds.Tables("IFM_PRE_LIST").Rows
                    ' Unlike the receivable match, GROUP_NAME is part of the key here, because
                    ' RunData2 groups combos by carrier as well.
                    If dr("CUSTOMER").ToString = row("CUSTOMER").ToString AndAlso dr("BRAND").ToString = row("BRAND").ToString AndAlso dr("CAR_MODEL").ToString = row("CAR_MODEL").ToString AndAlso dr("GROUP_NAME").ToString = row("GROUP_NAME").ToString AndAlso dr("POL").ToString = row("POL").ToString AndAlso dr("FROM_CITY").ToString = row("FROM_CITY").ToString AndAlso dr("TO_CITY").ToString = row("TO_CITY").ToString AndAlso dr("DEL").ToString = row("DEL").ToString Then

                        Dim flag As Boolean = False
                        ' The two amounts are checked independently. A shipment that already has
                        ' UNIT_RATE_AP can still receive ESTIMATE_VALUE2, and that alone sets flag
                        ' and produces a log row.
                        If dr("UNIT_RATE_AP").ToString = "" AndAlso row("UNIT_RATE_AP").ToString <> "" Then
                            dr("UNIT_RATE_AP") = row("UNIT_RATE_AP")
                            flag = True
                        End If
                        If dr("ESTIMATE_VALUE2").ToString = "" AndAlso row("ESTIMATE_VALUE2").ToString <> "" Then
                            dr("ESTIMATE_VALUE2") = row("ESTIMATE_VALUE2")
                            flag = True
                        End If

                        ' The freight and contract columns are written only when at least one of
                        ' the two amounts was filled. An existing UNIT_RATE_AP or ESTIMATE_VALUE2
                        ' is never overwritten.
                        If flag Then
                            dr("FREIGHT_POL2") = row("F_POL")
                            dr("FREIGHT_DEL2") = row("F_DEL")
                            ' CONTRACT_ID2 on the combo holds the currContractID set by RunData2,
                            ' so the shipment records which supplier contract priced it.
                            dr("CONTRACT_ID2") = row("CONTRACT_ID2")

                            Dim dr_new As DataRow = ds.Tables("S_AUTO_LOG").NewRow
                            dr_new("INTER_ID") = UIProxy.GetPKID
                            dr_new("CAR_ID") = dr("CAR_ID")
                            dr_new("CREATE_DATE") = UIProxy.GetAppServerDateTime
                            dr_new("CONTRACT_ID") = row("CONTRACT_ID2")
                            dr_new("RULE_POL") = row("F_POL")
                            dr_new("RULE_DEL") = row("F_DEL")
                            ' AR_AP 1 marks the log row as payable, matching the AR_AP = 1
                            ' contract filter in exeFreightAP.
                            dr_new("AR_AP") = 1
                            ' AMOUNT is always UNIT_RATE_AP, even when only ESTIMATE_VALUE2 was
                            ' filled.
                            dr_new("AMOUNT") = row("UNIT_RATE_AP")
                            dr_new("VIN") = dr("VIN")
                            ds.Tables("S_AUTO_LOG").Rows.Add(dr_new)
                        End If


                    End If
                Next
            End If
        Next

        ' The changed shipments and the new S_AUTO_LOG rows go out together in this one call.
        ' AcceptChanges runs only when the save reports success, as in UpdateUnitRate.
        If UIProxy.UpdateDataSet(ds) Then
            ds.AcceptChanges()
        End If
    End Sub


    '将分公司，区县，市，省区分，完全匹配 
    Sub RunData()

        ' ToTable(True, ...) keeps one row per distinct combination of the seven fields. For
        ' example, 50 shipments with the same customer, brand, model, addresses and cities are
        ' resolved once, and UpdateUnitRate copies the result back to all 50.
        Dim dv As New DataView(ds.Tables(0))

        ' Prices the receivable combos for currContractID. For each combo it checks the contract's
        ' customer and brand, then resolves POL, DEL, FROM_CITY and TO_CITY to district, city and
        ' province. Matching rules are sorted into four origin buckets, and each bucket's rules
        ' are searched by destination, starting from the most exact bucket. The first hit sets the
        ' combo's price columns.
        dt = dv.ToTable(True, "CUSTOMER", "BRAND", "CAR_MODEL", "POL", "DEL", "FROM_CITY", "TO_CITY")

        ' F_POL and F_DEL are plain String columns that record which origin and destination values
        ' priced the combo. UpdateUnitRate copies them to FREIGHT_POL and FREIGHT_DEL and into the
        ' log row.
        dt.Columns.Add("F_POL")
        dt.Columns.Add("F_DEL")
        ' The price columns start empty and stay empty for a combo that no rule matches.
        dt.Columns.Add("UNIT_RATE", GetType(Decimal))
        dt.Columns.Add("PRICE_HS", GetType(Decimal))
        dt.Columns.Add("PRICE_BHS", GetType(Decimal))
        dt.Columns.Add("ESTIMATE_VALUE", GetType(Decimal))
        ' CONTRACT_ID is an Integer column, so the currContractID text assigned to it below is
        ' converted when it is stored.
        dt.Columns.Add("CONTRACT_ID", GetType(Integer))

        '获取合同规则
        Dim ds_contract As DataSet = UIProxy.GetDataSet("S_CONTRACT", " AND CONTRACT_ID =" & currContractID)
        ' The contract and its rules are loaded once per call, outside the Try below, so a failure
        ' here skips RunData's own catch and reaches exeFreightAR's handler. The merge adds the
        ' rules as a second table, which the loop reads by the name S_CONTRACT_RULE.
        ds_contract.Merge(UIProxy.GetDataSet("S_CONTRACT_RULE", " AND CONTRACT_ID =" & currContractID).Tables(0))
        Try
            ' Rows of dt are written while dt is being enumerated. Only cell values change and no
            ' rows are added or removed, so the enumeration stays valid.
            For Each dr_temp As DataRow In dt.Rows

                ' The contract is read by CONTRACT_ID and is expected to return a row. If it
                ' returns none, Rows(0) throws and the catch below leaves every combo of this
                ' contract unpriced.
                Dim dr_parent = ds_contract.Tables("S_CONTRACT").Rows(0)
                Dim car_brand = dr_temp("BRAND").ToString
                Dim contract_brands = dr_parent("BRAND").ToString
                Dim car_model = dr_temp("CAR_MODEL").ToString
                ' Unlike RunData2, the customer is taken from the contract row, and this pass
                ' never reads the rules' own CUSTOMER column.
                Dim client_name As String = dr_parent("CUSTOMER").ToString
                ' The contract CUSTOMER must equal the combo's customer exactly. If it does not,
                ' the combo gets no price.
                If client_name <> dr_temp("CUSTOMER").ToString Then
                    Continue For
                End If

                ' The contract BRAND is a "/"-separated list matched element by element, with
                ' ordinal case-sensitive equality. For example, "X/Y" accepts X or Y but not "x".
                ' "X / Y" splits into "X " and " Y", so it accepts neither.
                If Not contract_brands.Split("/").Contains(car_brand) Then
                    '合同不包含该车型品牌
                    Continue For
                End If

                '获取地址信息：
                Dim pol As String = dr_temp("POL").ToString
                ' The three outputs start empty and stay empty when getApiAddress cannot resolve
                ' the address. The level comparisons below then compare against empty strings.
                Dim pol_qu As String = ""
                Dim pol_city As String = ""
                Dim pol_shen As String = ""
                ' getApiAddress may call the map service and insert into S_API_ADDRESS for each
                ' address not yet cached.
                getApiAddress(pol, pol_qu, pol_city, pol_shen)

                Dim del As String = dr_temp("DEL").ToString
                Dim del_qu As String = ""
                Dim del_city As String = ""
                Dim del_shen As String = ""
                getApiAddress(del, del_qu, del_city, del_shen)

                Dim from_city As String = dr_temp("FROM_CITY").ToString
                Dim from_qu As String = ""
                Dim from_shen As String = ""
                Dim from_city2 As String = ""
                ' FROM_CITY's resolved city goes into from_city2, so from_city keeps the raw text
                ' that the exact-level check compares with the rule's POL. TO_CITY is handled the
                ' same way through to_city2.
                getApiAddress(from_city, from_qu, from_city2, from_shen)

                Dim to_city As String = dr_temp("TO_CITY").ToString
                Dim to_qu As String = ""
                Dim to_shen As String = ""
                Dim to_city2 As String = ""
                getApiAddress(to_city, to_qu, to_city2, to_shen)

                '查找该地点的合同规则：
                Dim dv_rule = New DataView(ds_contract.Tables("S_CONTRACT_RULE"))

                '完全匹配 
                Dim rule_ids_pol1 As String = ""
                '区县匹配 
                Dim rule_ids_pol2 As String = ""
                '市匹配
                Dim rule_ids_pol3 As String = ""
                '省匹配
                Dim rule_ids_pol4 As String = ""

                ' A rule lands in at most one origin bucket, chosen by its POL_LEVEL. A rule whose
                ' POL_LEVEL is none of the four values is never used.
                For Each dr_rule As DataRow In ds_contract.Tables("S_CONTRACT_RULE").Rows


                    ' The exact level compares unresolved text: the combo's raw POL or raw
                    ' FROM_CITY must equal the rule's POL.
                    If dr_rule("POL_LEVEL").ToString = "完全匹配" Then   '匹配完全的地点 

                        If pol = dr_rule("POL").ToString OrElse from_city = dr_rule("POL").ToString Then

                            If client_name = dr_temp("CUSTOMER").ToString Then
                                '匹配合同客户 
                                If dr_rule("BRAND").ToString.Split("/").Contains(car_brand) Then
                                    ' An empty rule CAR_MODEL accepts every model of the listed
                                    ' brands. A non-empty one is a "/"-separated list.
                                    If dr_rule("CAR_MODEL").ToString <> "" Then
                                        If Not dr_rule("CAR_MODEL").ToString.Split("/").Contains(car_model) Then
                                            ' Continue For here drops the rule for this combo, so
                                            ' a rule whose model list excludes car_model joins no
                                            ' bucket.
                                            Continue For
                                        End If
                                    End If
                                    rule_ids_pol1 = rule_ids_pol1 & "," & dr_rule("RULE_ID").ToString
                                    Continue For
                                End If

                            End If

                        End If
                    End If


                    '匹配区县 
                    If dr_rule("POL_LEVEL").ToString = "区县" Then   '匹配区县的起运地 
                        ' District, city and province levels compare resolved values. If
                        ' getApiAddress left both pol_qu and from_qu empty, a 区县 rule whose
                        ' POL_DISTRICT is null or empty still matches, because both sides then
                        ' read as empty strings.
                        If pol_qu = dr_rule("POL_DISTRICT").ToString OrElse from_qu = dr_rule("POL_DISTRICT").ToString Then

                            If client_name = dr_temp("CUSTOMER").ToString Then
                                '匹配合同客户 
                                If dr_rule("BRAND").ToString.Split("/").Contains(car_brand) Then
                                    If dr_rule("CAR_MODEL").ToString <> "" Then
                                        If Not dr_rule("CAR_MODEL").ToString.Split("/").Contains(car_model) Then
                                            Continue For
                                        End If
                                    End If
                                    rule_ids_pol2 = rule_ids_pol2 & "," & dr_rule("RULE_ID").ToString
                                    Continue For
                                End If

                            End If

                        End If
                    End If

                    '匹配城市 
                    If dr_rule("POL_LEVEL").ToString = "市" Then   '匹配城市的起运地
                        ' For example, when POL resolves to city C1, a 市 rule with POL_CITY C1
                        ' goes into rule_ids_pol3. The same happens when FROM_CITY resolves to C1
                        ' and POL resolves elsewhere.
                        If pol_city = dr_rule("POL_CITY").ToString OrElse from_city2 = dr_rule("POL_CITY").ToString Then


                            If client_name = dr_temp("CUSTOMER").ToString Then
                                '匹配合同客户 
                                If dr_rule("BRAND").ToString.Split("/").Contains(car_brand) Then
                                    If dr_rule("CAR_MODEL").ToString <> "" Then
                                        If Not dr_rule("CAR_MODEL").ToString.Split("/").Contains(car_model) Then
                                            Continue For
                                        End If
                                    End If
                                    rule_ids_pol3 = rule_ids_pol3 & "," & dr_rule("RULE_ID").ToString
                                    Continue For
                                End If

                            End If

                        End If
                    End If


                    '匹配省份 
                    If dr_rule("POL_LEVEL").ToString = "省" Then   '匹配省份的起运地
                        If pol_shen = dr_rule("POL_PROVINCE").ToString OrElse from_shen = dr_rule("POL_PROVINCE").ToString Then


                            If client_name = dr_temp("CUSTOMER").ToString Then
                                '匹配合同客户 
                                If dr_rule("BRAND").ToString.Split("/").Contains(car_brand) Then
                                    If dr_rule("CAR_MODEL").ToString <> "" Then
                                        If Not dr_rule("CAR_MODEL").ToString.Split("/").Contains(car_model) Then
                                            Continue For
                                        End If
                                    End If
                                    rule_ids_pol4 = rule_ids_pol4 & "," & dr_rule("RULE_ID").ToString
                                    Continue For
                                End If

                            End If

                        End If
                    End If


                Next

                ' Remove(0, 1) drops the leading comma from the joined list. For example ",7,9"
                ' becomes "7,9", and the filter reads RULE_ID IN (7,9).
                If rule_ids_pol1.Length > 0 Then
                    rule_ids_pol1 = rule_ids_pol1.Remove(0, 1)

                    Dim filterstr As String
                    ' RULE_ID values are joined unquoted, so the IN filter relies on numeric rule
                    ' IDs. dv_rule is created fresh for each combo, so a filter set here never
                    ' carries over to the next combo.
                    filterstr = " RULE_ID IN (" & rule_ids_pol1 & ")"
                    ' RowFilter is replaced, not added to, at each origin level. Each level's
                    ' destination search therefore sees only that level's rule IDs.
                    dv_rule.RowFilter = filterstr

                    ' The exact destination level compares the raw DEL or raw TO_CITY with the
                    ' rule's DEL, mirroring the exact origin check.
                    Dim search As String

                    '完全匹配 
                    search = "DEL_LEVEL='完全匹配' AND (DEL='" & del & "' or DEL = '" & to_city & "') "
                    ' Destination levels are tried from exact down to province. Within a level the
                    ' first matching rule row wins, so rule order decides between duplicates.
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        ' F_POL records POL even when the rule matched through FROM_CITY.
                        ' Likewise, F_DEL records DEL even when the match came through TO_CITY.
                        dr_temp("F_POL") = pol
                        dr_temp("F_DEL") = del
                        ' Each ToTable call builds a new table from the filtered view, and Select
                        ' runs again on it, so the four assignments repeat the same search. They
                        ' all read the same first row because the order does not change between
                        ' calls. AR_AMOUNT is the receivable amount, and it lands in UNIT_RATE.
                        dr_temp("UNIT_RATE") = dv_rule.ToTable.Select(search)(0)("AR_AMOUNT")
                        dr_temp("PRICE_HS") = dv_rule.ToTable.Select(search)(0)("PRICE_HS")
                        dr_temp("PRICE_BHS") = dv_rule.ToTable.Select(search)(0)("PRICE_BHS")
                        dr_temp("ESTIMATE_VALUE") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE")
                        ' currContractID is text and is converted for the Integer CONTRACT_ID
                        ' column on assignment.
                        dr_temp("CONTRACT_ID") = currContractID
                        ' Continue For moves on to the next combo and skips all lower origin
                        ' levels.
                        Continue For
                    End If
                    search = "DEL_LEVEL='区县' AND (DEL_DISTRICT='" & del_qu & "' or DEL_DISTRICT='" & to_qu & "' ) "
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol
                        ' At the district destination level, F_DEL is DEL's resolved district,
                        ' even when the match came from TO_CITY's district.
                        dr_temp("F_DEL") = del_qu
                        dr_temp("UNIT_RATE") = dv_rule.ToTable.Select(search)(0)("AR_AMOUNT")
                        dr_temp("PRICE_HS") = dv_rule.ToTable.Select(search)(0)("PRICE_HS")
                        dr_temp("PRICE_BHS") = dv_rule.ToTable.Select(search)(0)("PRICE_BHS")
                        dr_temp("ESTIMATE_VALUE") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE")
                        dr_temp("CONTRACT_ID") = currContractID
                        Continue For
                    End If
                    ' The city destination level compares DEL_CITY with the resolved cities of DEL
                    ' and TO_CITY.
                    search = "DEL_LEVEL='市'  AND (DEL_CITY='" & del_city & "' or DEL_CITY='" & to_city2 & "') "
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol
                        dr_temp("F_DEL") = del_city
                        dr_temp("UNIT_RATE") = dv_rule.ToTable.Select(search)(0)("AR_AMOUNT")
                        dr_temp("PRICE_HS") = dv_rule.ToTable.Select(search)(0)("PRICE_HS")
                        dr_temp("PRICE_BHS") = dv_rule.ToTable.Select(search)(0)("PRICE_BHS")
                        dr_temp("ESTIMATE_VALUE") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE")
                        dr_temp("CONTRACT_ID") = currContractID
                        Continue For
                    End If
                    search = "DEL_LEVEL='省' AND (DEL_PROVINCE='" & del_shen & "' or DEL_PROVINCE='" & to_shen & "' ) "
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol
                        dr_temp("F_DEL") = del_shen
                        dr_temp("UNIT_RATE") = dv_rule.ToTable.Select(search)(0)("AR_AMOUNT")
                        dr_temp("PRICE_HS") = dv_rule.ToTable.Select(search)(0)("PRICE_HS")
                        dr_temp("PRICE_BHS") = dv_rule.ToTable.Select(search)(0)("PRICE_BHS")
                        dr_temp("ESTIMATE_VALUE") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE")
                        dr_temp("CONTRACT_ID") = currContractID
                        Continue For
                    End If

                End If
                ' Reached when no rule at the previous origin level matched the destination, as
                ' well as when that level had no candidates. So an exact-origin rule with no
                ' matching destination does not block a district, city or province rule from
                ' pricing the combo.
                If rule_ids_pol2.Length > 0 Then
                    rule_ids_pol2 = rule_ids_pol2.Remove(0, 1)

                    Dim filterstr As String
                    filterstr = " RULE_ID IN (" & rule_ids_pol2 & ")"
                    dv_rule.RowFilter = filterstr

                    Dim search As String

                    '完全匹配 
                    search = "DEL_LEVEL='完全匹配' AND (DEL='" & del & "' or DEL='" & to_city & "') "
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol_qu
                        ' In this bucket an exact destination match writes DEL and TO_CITY joined
                        ' by "/" into F_DEL. The other three origin buckets write DEL alone at
                        ' their exact destination level.
                        dr_temp("F_DEL") = del & "/" & to_city
                        dr_temp("UNIT_RATE") = dv_rule.ToTable.Select(search)(0)("AR_AMOUNT")
                        dr_temp("PRICE_HS") = dv_rule.ToTable.Select(search)(0)("PRICE_HS")
                        dr_temp("PRICE_BHS") = dv_rule.ToTable.Select(search)(0)("PRICE_BHS")
                        dr_temp("ESTIMATE_VALUE") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE")
                        dr_temp("CONTRACT_ID") = currContractID
                        Continue For
                    End If
                    search = "DEL_LEVEL='区县' AND (DEL_DISTRICT='" & del_qu & "' or DEL_DISTRICT='" & to_qu & "') "
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        ' F_POL is POL's resolved district, even when the rule matched through
                        ' FROM_CITY's district.
                        dr_temp("F_POL") = pol_qu
                        dr_temp("F_DEL") = del_qu
                        dr_temp("UNIT_RATE") = dv_rule.ToTable.Select(search)(0)("AR_AMOUNT")
                        dr_temp("PRICE_HS") = dv_rule.ToTable.Select(search)(0)("PRICE_HS")
                        dr_temp("PRICE_BHS") = dv_rule.ToTable.Select(search)(0)("PRICE_BHS")
                        dr_temp("ESTIMATE_VALUE") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE")
                        dr_temp("CONTRACT_ID") = currContractID
                        Continue For
                    End If
                    search = "DEL_LEVEL='市' AND (DEL_CITY='" & del_city & "' or DEL_CITY='" & to_city2 & "' )"
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol_qu
                        dr_temp("F_DEL") = del_city
                        dr_temp("UNIT_RATE") = dv_rule.ToTable.Select(search)(0)("AR_AMOUNT")
                        dr_temp("PRICE_HS") = dv_rule.ToTable.Select(search)(0)("PRICE_HS")
                        dr_temp("PRICE_BHS") = dv_rule.ToTable.Select(search)(0)("PRICE_BHS")
                        dr_temp("ESTIMATE_VALUE") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE")
                        dr_temp("CONTRACT_ID") = currContractID
                        Continue For
                    End If
                    search = "DEL_LEVEL='省' AND (DEL_PROVINCE='" & del_shen & "' or DEL_PROVINCE='" & to_shen & "') "
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol_qu
                        dr_temp("F_DEL") = del_shen
                        dr_temp("UNIT_RATE") = dv_rule.ToTable.Select(search)(0)("AR_AMOUNT")
                        dr_temp("PRICE_HS") = dv_rule.ToTable.Select(search)(0)("PRICE_HS")
                        dr_temp("PRICE_BHS") = dv_rule.ToTable.Select(search)(0)("PRICE_BHS")
                        dr_temp("ESTIMATE_VALUE") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE")
                        dr_temp("CONTRACT_ID") = currContractID
                        Continue For
                    End If

                End If
                ' Worked case: no exact or district rule matched, and rule 9 is a 市 rule whose
                ' POL_CITY equals pol_city. rule_ids_pol3 is ",9", which becomes "9", and the view
                ' is filtered to RULE_ID IN (9). Suppose rule 9 has DEL_LEVEL 市 and DEL_CITY equal
                ' to del_city. The exact and district searches then find nothing, and the city
                ' search finds rule 9. F_POL becomes pol_city and F_DEL becomes del_city.
                If rule_ids_pol3.Length > 0 Then
                    rule_ids_pol3 = rule_ids_pol3.Remove(0, 1)

                    Dim filterstr As String
                    filterstr = " RULE_ID IN (" & rule_ids_pol3 & ")"
                    dv_rule.RowFilter = filterstr

                    Dim search As String

                    '完全匹配 
                    search = "DEL_LEVEL='完全匹配' AND (DEL='" & del & "' or  DEL='" & to_city & "') "
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol_city
                        dr_temp("F_DEL") = del
                        dr_temp("UNIT_RATE") = dv_rule.ToTable.Select(search)(0)("AR_AMOUNT")
                        dr_temp("PRICE_HS") = dv_rule.ToTable.Select(search)(0)("PRICE_HS")
                        dr_temp("PRICE_BHS") = dv_rule.ToTable.Select(search)(0)("PRICE_BHS")
                        dr_temp("ESTIMATE_VALUE") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE")
                        dr_temp("CONTRACT_ID") = currContractID
                        Continue For
                    End If
                    search = "DEL_LEVEL='区县' AND (DEL_DISTRICT='" & del_qu & "' or DEL_DISTRICT='" & to_qu & "')"
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol_city
                        dr_temp("F_DEL") = del_qu
                        dr_temp("UNIT_RATE") = dv_rule.ToTable.Select(search)(0)("AR_AMOUNT")
                        dr_temp("PRICE_HS") = dv_rule.ToTable.Select(search)(0)("PRICE_HS")
                        dr_temp("PRICE_BHS") = dv_rule.ToTable.Select(search)(0)("PRICE_BHS")
                        dr_temp("ESTIMATE_VALUE") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE")
                        dr_temp("CONTRACT_ID") = currContractID
                        Continue For
                    End If
                    search = "DEL_LEVEL='市' AND (DEL_CITY='" & del_city & "' or DEL_CITY='" & to_city2 & "') "
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol_city
                        dr_temp("F_DEL") = del_city
                        dr_temp("UNIT_RATE") = dv_rule.ToTable.Select(search)(0)("AR_AMOUNT")
                        dr_temp("PRICE_HS") = dv_rule.ToTable.Select(search)(0)("PRICE_HS")
                        dr_temp("PRICE_BHS") = dv_rule.ToTable.Select(search)(0)("PRICE_BHS")
                        dr_temp("ESTIMATE_VALUE") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE")
                        dr_temp("CONTRACT_ID") = currContractID
                        Continue For
                    End If
                    search = "DEL_LEVEL='省' AND (DEL_PROVINCE='" & del_shen & "' or DEL_PROVINCE='" & to_shen & "') "
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol_city
                        dr_temp("F_DEL") = del_shen
                        dr_temp("UNIT_RATE") = dv_rule.ToTable.Select(search)(0)("AR_AMOUNT")
                        dr_temp("PRICE_HS") = dv_rule.ToTable.Select(search)(0)("PRICE_HS")
                        dr_temp("PRICE_BHS") = dv_rule.ToTable.Select(search)(0)("PRICE_BHS")
                        dr_temp("ESTIMATE_VALUE") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE")
                        dr_temp("CONTRACT_ID") = currContractID
                        Continue For
                    End If

                End If
                ' The province bucket is the last one tried. If no destination level matches here
                ' either, the combo keeps empty price columns and UpdateUnitRate skips it.
                If rule_ids_pol4.Length > 0 Then
                    rule_ids_pol4 = rule_ids_pol4.Remove(0, 1)

                    Dim filterstr As String
                    filterstr = " RULE_ID IN (" & rule_ids_pol4 & ")"
                    dv_rule.RowFilter = filterstr

                    Dim search As String

                    '完全匹配 
                    search = "DEL_LEVEL='完全匹配' AND (DEL='" & del & "' or DEL='" & to_city & "' ) "
                    ' The last origin level uses nested Else instead of Continue For. The
                    ' first-match order is the same.
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        ' At this level F_POL records POL's resolved province.
                        dr_temp("F_POL") = pol_shen
                        dr_temp("F_DEL") = del
                        dr_temp("UNIT_RATE") = dv_rule.ToTable.Select(search)(0)("AR_AMOUNT")
                        dr_temp("PRICE_HS") = dv_rule.ToTable.Select(search)(0)("PRICE_HS")
                        dr_temp("PRICE_BHS") = dv_rule.ToTable.Select(search)(0)("PRICE_BHS")
                        dr_temp("ESTIMATE_VALUE") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE")
                        dr_temp("CONTRACT_ID") = currContractID
                    Else

                        search = "DEL_LEVEL='区县' AND (DEL_DISTRICT='" & del_qu & "' or DEL_DISTRICT='" & to_qu & "') "
                        If dv_rule.ToTable.Select(search).Length > 0 Then
                            dr_temp("F_POL") = pol_shen
                            dr_temp("F_DEL") = del_qu
                            dr_temp("UNIT_RATE") = dv_rule.ToTable.Select(search)(0)("AR_AMOUNT")
                            dr_temp("PRICE_HS") = dv_rule.ToTable.Select(search)(0)("PRICE_HS")
                            dr_temp("PRICE_BHS") = dv_rule.ToTable.Select(search)(0)("PRICE_BHS")
                            dr_temp("ESTIMATE_VALUE") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE")
                            dr_temp("CONTRACT_ID") = currContractID
                        Else
                            search = "DEL_LEVEL='市' AND (DEL_CITY='" & del_city & "' or DEL_CITY='" & to_city2 & "') "
                            If dv_rule.ToTable.Select(search).Length > 0 Then
                                dr_temp("F_POL") = pol_shen
                                dr_temp("F_DEL") = del_city
                                dr_temp("UNIT_RATE") = dv_rule.ToTable.Select(search)(0)("AR_AMOUNT")
                                dr_temp("PRICE_HS") = dv_rule.ToTable.Select(search)(0)("PRICE_HS")
                                dr_temp("PRICE_BHS") = dv_rule.ToTable.Select(search)(0)("PRICE_BHS")
                                dr_temp("ESTIMATE_VALUE") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE")
                                dr_temp("CONTRACT_ID") = currContractID
                            Else
                                search = "DEL_LEVEL='省' AND (DEL_PROVINCE='" & del_shen & "' or DEL_PROVINCE='" & to_shen & "') "
                                If dv_rule.ToTable.Select(search).Length > 0 Then
                                    dr_temp("F_POL") = pol_shen
                                    dr_temp("F_DEL") = del_shen
                                    dr_temp("UNIT_RATE") = dv_rule.ToTable.Select(search)(0)("AR_AMOUNT")
                                    dr_temp("PRICE_HS") = dv_rule.ToTable.Select(search)(0)("PRICE_HS")
                                    dr_temp("PRICE_BHS") = dv_rule.ToTable.Select(search)(0)("PRICE_BHS")
                                    dr_temp("ESTIMATE_VALUE") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE")
                                    dr_temp("CONTRACT_ID") = currContractID
                                End If
                            End If

                        End If

                    End If
                End If

            Next

        Catch ex As Exception
            ' The Try wraps the whole combo loop, so one exception ends pricing for the remaining
            ' combos of this contract. Combos already priced keep their values, and UpdateUnitRate
            ' still runs for them.
            UIProxy.ExeSql("insert into s_error values(PK_ID.NEXTVAL,SYSDATE,'客户合同" & SqlStr(ex.Message) & "')")
        End Try

    End Sub

    ''' <summary>
    ''' Prices the payable combos for currContractID with the same bucket-and-search scheme as
    ''' RunData. Combos are also split by GROUP_NAME, and the contract is checked on SUPPLIER
    ''' instead of CUSTOMER. Each rule's own CUSTOMER list is also checked. The routine reads
    ''' AP_AMOUNT and ESTIMATE_VALUE2 and writes its results into the columns ending in 2.
    ''' </summary>
    Sub RunData2()

        Dim dv As New DataView(ds.Tables(0))

        ' GROUP_NAME is part of the distinct key. The same route and vehicle handled by two groups
        ' therefore becomes two combos, each checked against the contract's SUPPLIER.
        dt = dv.ToTable(True, "CUSTOMER", "GROUP_NAME", "BRAND", "CAR_MODEL", "POL", "DEL", "FROM_CITY", "TO_CITY")

        dt.Columns.Add("F_POL")
        dt.Columns.Add("F_DEL")

        dt.Columns.Add("UNIT_RATE_AP", GetType(Decimal))
        dt.Columns.Add("ESTIMATE_VALUE2", GetType(Decimal))

        ' CONTRACT_ID2 is an Integer column. RunData2 stores currContractID there, and the match
        ' count printed after the loop counts rows where it is above 0.
        dt.Columns.Add("CONTRACT_ID2", GetType(Integer))
        '获取合同规则
        Dim ds_contract As DataSet = UIProxy.GetDataSet("S_CONTRACT", " AND CONTRACT_ID =" & currContractID)
        ' This is loaded once per call and outside the Try, so a failure here goes to
        ' exeFreightAP's handler instead of RunData2's catch.
        ds_contract.Merge(UIProxy.GetDataSet("S_CONTRACT_RULE", " AND CONTRACT_ID =" & currContractID).Tables(0))
        Try

            For Each dr_temp As DataRow In dt.Rows

                ' The supplier contract is read by CONTRACT_ID and is expected to return a row.
                ' Rows(0) throws if it returns none.
                Dim dr_parent = ds_contract.Tables("S_CONTRACT").Rows(0)
                Dim car_brand = dr_temp("BRAND").ToString
                Dim contract_brands = dr_parent("BRAND").ToString
                Dim car_model = dr_temp("CAR_MODEL").ToString
                ' Here the customer comes from the combo rather than the contract, because each
                ' rule's CUSTOMER list is checked against it below.
                Dim client_name As String = dr_temp("CUSTOMER").ToString
                ' supplier_name is the contract's SUPPLIER, the same value exeFreightAP used to
                ' select shipments by GROUP_NAME.
                Dim supplier_name As String = dr_parent("SUPPLIER").ToString

                ' A non-empty SUPPLIER, including 全部, must equal the combo's GROUP_NAME. An empty
                ' SUPPLIER lets every group through.
                If supplier_name <> "" OrElse supplier_name = "全部" Then
                    '合同不包含该客户
                    If supplier_name <> dr_temp("GROUP_NAME").ToString Then
                        Continue For
                    End If
                End If
                ' This is the same contract brand check as in RunData: car_brand must equal one
                ' element of the "/"-separated BRAND list exactly.
                If Not contract_brands.Split("/").Contains(car_brand) Then
                    '合同不包含该车型品牌
                    Continue For
                End If

                Dim pol As String = dr_temp("POL").ToString
                Dim pol_qu As String = ""
                Dim pol_city As String = ""
                Dim pol_shen As String = ""
                getApiAddress(pol, pol_qu, pol_city, pol_shen)

                Dim del As String = dr_temp("DEL").ToString
                Dim del_qu As String = ""
                Dim del_city As String = ""
                Dim del_shen As String = ""
                getApiAddress(del, del_qu, del_city, del_shen)

                Dim from_city As String = dr_temp("FROM_CITY").ToString
                Dim from_qu As String = ""
                Dim from_shen As String = ""
                Dim from_city2 As String = ""
                ' FROM_CITY and TO_CITY are resolved here too, so each origin level can match
                ' either POL or FROM_CITY, and each destination level either DEL or TO_CITY.
                getApiAddress(from_city, from_qu, from_city2, from_shen)

                Dim to_city As String = dr_temp("TO_CITY").ToString
                Dim to_qu As String = ""
                Dim to_shen As String = ""
                Dim to_city2 As String = ""
                getApiAddress(to_city, to_qu, to_city2, to_shen)

                '查找该地点的合同规则：
                Dim dv_rule = New DataView(ds_contract.Tables("S_CONTRACT_RULE"))

                '完全匹配 
                Dim rule_ids_pol1 As String = ""
                '区县匹配 
                Dim rule_ids_pol2 As String = ""
                '市匹配
                Dim rule_ids_pol3 As String = ""
                '省匹配
                Dim rule_ids_pol4 As String = ""

                For Each dr_rule As DataRow In ds_contract.Tables("S_CONTRACT_RULE").Rows


                    If dr_rule("POL_LEVEL").ToString = "完全匹配" Then   '匹配完全的地点 

                        ' The exact origin level uses the same raw comparison as RunData: POL or
                        ' FROM_CITY against the rule's POL.
                        If pol = dr_rule("POL").ToString OrElse from_city = dr_rule("POL").ToString Then
                            ' The rule CUSTOMER is a "/"-separated list. An empty value accepts
                            ' any customer.
                            If dr_rule("CUSTOMER").ToString.Split("/").Contains(client_name) OrElse dr_rule("CUSTOMER").ToString = "" Then
                                '匹配合同客户 
                                If dr_rule("BRAND").ToString.Split("/").Contains(car_brand) Then
                                    If dr_rule("CAR_MODEL").ToString <> "" Then
                                        If Not dr_rule("CAR_MODEL").ToString.Split("/").Contains(car_model) Then
                                            Continue For
                                        End If
                                    End If
                                    rule_ids_pol1 = rule_ids_pol1 & "," & dr_rule("RULE_ID").ToString
                                    Continue For
                                End If
                            End If
                        End If
                    End If


                    '匹配区县 
                    If dr_rule("POL_LEVEL").ToString = "区县" Then   '匹配区县的起运地 
                        If pol_qu = dr_rule("POL_DISTRICT").ToString OrElse from_qu = dr_rule("POL_DISTRICT").ToString Then

                            If dr_rule("CUSTOMER").ToString.Split("/").Contains(client_name) OrElse dr_rule("CUSTOMER").ToString = "" Then '匹配合同客户
                                ' The rule BRAND is split on "/" like the contract's. An empty
                                ' rule BRAND splits into one empty element, so it is not a
                                ' wildcard the way an empty CAR_MODEL is. It matches only a combo
                                ' whose brand is empty, and this holds in both pricing routines.
                                If dr_rule("BRAND").ToString.Split("/").Contains(car_brand) Then
                                    If dr_rule("CAR_MODEL").ToString <> "" Then
                                        If Not dr_rule("CAR_MODEL").ToString.Split("/").Contains(car_model) Then
                                            Continue For
                                        End If
                                    End If
                                    rule_ids_pol2 = rule_ids_pol2 & "," & dr_rule("RULE_ID").ToString
                                    Continue For
                                End If
                            End If
                        End If
                    End If

                    '匹配城市 
                    If dr_rule("POL_LEVEL").ToString = "市" Then   '匹配城市的起运地
                        If pol_city = dr_rule("POL_CITY").ToString OrElse from_city2 = dr_rule("POL_CITY").ToString Then
                            If dr_rule("CUSTOMER").ToString.Split("/").Contains(client_name) OrElse dr_rule("CUSTOMER").ToString = "" Then
                                '匹配合同客户 
                                If dr_rule("BRAND").ToString.Split("/").Contains(car_brand) Then
                                    If dr_rule("CAR_MODEL").ToString <> "" Then
                                        If Not dr_rule("CAR_MODEL").ToString.Split("/").Contains(car_model) Then
                                            Continue For
                                        End If
                                    End If
                                    rule_ids_pol3 = rule_ids_pol3 & "," & dr_rule("RULE_ID").ToString
                                    Continue For
                                End If
                            End If
                        End If
                    End If


                    '匹配省份 
                    If dr_rule("POL_LEVEL").ToString = "省" Then   '匹配省份的起运地
                        If pol_shen = dr_rule("POL_PROVINCE").ToString OrElse from_shen = dr_rule("POL_PROVINCE").ToString Then
                            If dr_rule("CUSTOMER").ToString.Split("/").Contains(client_name) OrElse dr_rule("CUSTOMER").ToString = "" Then
                                If dr_rule("BRAND").ToString.Split("/").Contains(car_brand) Then
                                    If dr_rule("CAR_MODEL").ToString <> "" Then
                                        If Not dr_rule("CAR_MODEL").ToString.Split("/").Contains(car_model) Then
                                            Continue For
                                        End If
                                    End If
                                    rule_ids_pol4 = rule_ids_pol4 & "," & dr_rule("RULE_ID").ToString
                                    Continue For
                                End If
                            End If
                        End If
                    End If
                Next

                If rule_ids_pol1.Length > 0 Then
                    rule_ids_pol1 = rule_ids_pol1.Remove(0, 1)

                    Dim filterstr As String
                    filterstr = " RULE_ID IN (" & rule_ids_pol1 & ")"
                    dv_rule.RowFilter = filterstr

                    Dim search As String

                    '完全匹配
                    search = "DEL_LEVEL='完全匹配' AND (DEL='" & del & "' or  DEL='" & to_city & "') "
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol
                        ' F_DEL records both destination candidates joined by "/". For example,
                        ' DEL "A" and TO_CITY "B" give "A/B".
                        dr_temp("F_DEL") = del & "/" & to_city
                        ' AP_AMOUNT is the payable amount. It lands in UNIT_RATE_AP, which
                        ' UpdateUnitRateAp copies onto the shipment.
                        dr_temp("UNIT_RATE_AP") = dv_rule.ToTable.Select(search)(0)("AP_AMOUNT")
                        dr_temp("ESTIMATE_VALUE2") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE2")
                        dr_temp("CONTRACT_ID2") = currContractID
                        Continue For
                    End If
                    search = "DEL_LEVEL='区县' AND (DEL_DISTRICT='" & del_qu & "' or DEL_DISTRICT='" & to_qu & "' )"
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol
                        ' When one side of the destination did not resolve, its half of F_DEL is
                        ' empty. For example, district D1 for DEL and nothing for TO_CITY gives
                        ' "D1/".
                        dr_temp("F_DEL") = del_qu & "/" & to_qu
                        dr_temp("UNIT_RATE_AP") = dv_rule.ToTable.Select(search)(0)("AP_AMOUNT")
                        dr_temp("ESTIMATE_VALUE2") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE2")
                        dr_temp("CONTRACT_ID2") = currContractID
                        Continue For
                    End If
                    search = "DEL_LEVEL='市' AND (DEL_CITY='" & del_city & "'  or DEL_CITY='" & to_city2 & "') "
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol
                        dr_temp("F_DEL") = del_city & "/" & to_city2
                        dr_temp("UNIT_RATE_AP") = dv_rule.ToTable.Select(search)(0)("AP_AMOUNT")
                        dr_temp("ESTIMATE_VALUE2") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE2")
                        dr_temp("CONTRACT_ID2") = currContractID
                        Continue For
                    End If
                    search = "DEL_LEVEL='省' AND (DEL_PROVINCE='" & del_shen & "'  or DEL_PROVINCE='" & to_shen & "') "
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol
                        dr_temp("F_DEL") = del_shen & "/" & to_shen
                        dr_temp("UNIT_RATE_AP") = dv_rule.ToTable.Select(search)(0)("AP_AMOUNT")
                        dr_temp("ESTIMATE_VALUE2") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE2")
                        dr_temp("CONTRACT_ID2") = currContractID
                        Continue For
                    End If

                End If
                If rule_ids_pol2.Length > 0 Then
                    rule_ids_pol2 = rule_ids_pol2.Remove(0, 1)

                    Dim filterstr As String
                    filterstr = " RULE_ID IN (" & rule_ids_pol2 & ")"
                    dv_rule.RowFilter = filterstr

                    Dim search As String

                    '完全匹配
                    search = "DEL_LEVEL='完全匹配' AND (DEL='" & del & "'  or  DEL='" & to_city & "')"
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        ' F_POL is POL's resolved district, even when FROM_CITY's district
                        ' produced the match.
                        dr_temp("F_POL") = pol_qu
                        dr_temp("F_DEL") = del & "/" & to_city
                        dr_temp("UNIT_RATE_AP") = dv_rule.ToTable.Select(search)(0)("AP_AMOUNT")
                        dr_temp("ESTIMATE_VALUE2") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE2")
                        dr_temp("CONTRACT_ID2") = currContractID
                        Continue For
                    End If
                    search = "DEL_LEVEL='区县' AND (DEL_DISTRICT='" & del_qu & "'  or DEL_DISTRICT='" & to_qu & "') "
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol_qu
                        dr_temp("F_DEL") = del_qu & "/" & to_qu
                        dr_temp("UNIT_RATE_AP") = dv_rule.ToTable.Select(search)(0)("AP_AMOUNT")
                        dr_temp("ESTIMATE_VALUE2") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE2")
                        dr_temp("CONTRACT_ID2") = currContractID
                        Continue For
                    End If
                    search = "DEL_LEVEL='市' AND (DEL_CITY='" & del_city & "'  or DEL_CITY='" & to_city2 & "') "
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol_qu
                        dr_temp("F_DEL") = del_city & "/" & to_city2
                        dr_temp("UNIT_RATE_AP") = dv_rule.ToTable.Select(search)(0)("AP_AMOUNT")
                        dr_temp("ESTIMATE_VALUE2") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE2")
                        dr_temp("CONTRACT_ID2") = currContractID
                        Continue For
                    End If
                    search = "DEL_LEVEL='省' AND (DEL_PROVINCE='" & del_shen & "' or DEL_PROVINCE='" & to_shen & "') "
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol_qu
                        dr_temp("F_DEL") = del_shen & "/" & to_shen
                        dr_temp("UNIT_RATE_AP") = dv_rule.ToTable.Select(search)(0)("AP_AMOUNT")
                        dr_temp("ESTIMATE_VALUE2") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE2")
                        dr_temp("CONTRACT_ID2") = currContractID
                        Continue For
                    End If

                End If
                If rule_ids_pol3.Length > 0 Then
                    rule_ids_pol3 = rule_ids_pol3.Remove(0, 1)

                    Dim filterstr As String
                    filterstr = " RULE_ID IN (" & rule_ids_pol3 & ")"
                    dv_rule.RowFilter = filterstr

                    Dim search As String

                    '完全匹配 
                    search = "DEL_LEVEL='完全匹配' AND (DEL='" & del & "' or DEL='" & to_city & "')"
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol_city
                        dr_temp("F_DEL") = del & "/" & to_city
                        dr_temp("UNIT_RATE_AP") = dv_rule.ToTable.Select(search)(0)("AP_AMOUNT")
                        dr_temp("ESTIMATE_VALUE2") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE2")
                        dr_temp("CONTRACT_ID2") = currContractID
                        Continue For
                    End If
                    search = "DEL_LEVEL='区县' AND (DEL_DISTRICT='" & del_qu & "' or DEL_DISTRICT='" & to_qu & "') "
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol_city
                        dr_temp("F_DEL") = del_qu & "/" & to_qu
                        dr_temp("UNIT_RATE_AP") = dv_rule.ToTable.Select(search)(0)("AP_AMOUNT")
                        dr_temp("ESTIMATE_VALUE2") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE2")
                        dr_temp("CONTRACT_ID2") = currContractID
                        Continue For
                    End If
                    search = "DEL_LEVEL='市' AND (DEL_CITY='" & del_city & "'  or DEL_CITY='" & to_city2 & "' ) "
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol_city
                        dr_temp("F_DEL") = del_city & "/" & to_city2
                        dr_temp("UNIT_RATE_AP") = dv_rule.ToTable.Select(search)(0)("AP_AMOUNT")
                        dr_temp("ESTIMATE_VALUE2") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE2")
                        dr_temp("CONTRACT_ID2") = currContractID
                        Continue For
                    End If
                    search = "DEL_LEVEL='省' AND (DEL_PROVINCE='" & del_shen & "'  or DEL_PROVINCE='" & to_shen & "') "
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol_city
                        dr_temp("F_DEL") = del_shen & "/" & to_shen
                        dr_temp("UNIT_RATE_AP") = dv_rule.ToTable.Select(search)(0)("AP_AMOUNT")
                        dr_temp("ESTIMATE_VALUE2") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE2")
                        dr_temp("CONTRACT_ID2") = currContractID
                        Continue For
                    End If

                End If
                ' If the province bucket finds no destination either, the combo's columns ending
                ' in 2 stay empty and UpdateUnitRateAp skips it.
                If rule_ids_pol4.Length > 0 Then
                    rule_ids_pol4 = rule_ids_pol4.Remove(0, 1)

                    Dim filterstr As String
                    filterstr = " RULE_ID IN (" & rule_ids_pol4 & ")"
                    dv_rule.RowFilter = filterstr

                    Dim search As String

                    '完全匹配 
                    search = "DEL_LEVEL='完全匹配' AND (DEL='" & del & "'  or DEL='" & to_city & "') "
                    If dv_rule.ToTable.Select(search).Length > 0 Then
                        dr_temp("F_POL") = pol_shen
                        dr_temp("F_DEL") = del & "/" & to_city
                        dr_temp("UNIT_RATE_AP") = dv_rule.ToTable.Select(search)(0)("AP_AMOUNT")
                        dr_temp("ESTIMATE_VALUE2") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE2")
                        dr_temp("CONTRACT_ID2") = currContractID
                    Else
                        search = "DEL_LEVEL='区县' AND (DEL_DISTRICT='" & del_qu & "'  or DEL_DISTRICT='" & to_qu & "') "
                        If dv_rule.ToTable.Select(search).Length > 0 Then
                            dr_temp("F_POL") = pol_shen
                            dr_temp("F_DEL") = del_qu & "/" & to_qu
                            dr_temp("UNIT_RATE_AP") = dv_rule.ToTable.Select(search)(0)("AP_AMOUNT")
                            dr_temp("ESTIMATE_VALUE2") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE2")
                            dr_temp("CONTRACT_ID2") = currContractID
                        Else
                            search = "DEL_LEVEL='市' AND (DEL_CITY='" & del_city & "'  or DEL_CITY='" & to_city2 & "') "
                            If dv_rule.ToTable.Select(search).Length > 0 Then
                                dr_temp("F_POL") = pol_shen
                                dr_temp("F_DEL") = del_city & "/" & to_city2
                                dr_temp("UNIT_RATE_AP") = dv_rule.ToTable.Select(search)(0)("AP_AMOUNT")
                                dr_temp("ESTIMATE_VALUE2") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE2")
                                dr_temp("CONTRACT_ID2") = currContractID
                            Else
                                search = "DEL_LEVEL='省' AND (DEL_PROVINCE='" & del_shen & "'  or DEL_PROVINCE='" & to_shen & "') "
                                If dv_rule.ToTable.Select(search).Length > 0 Then
                                    dr_temp("F_POL") = pol_shen
                                    dr_temp("F_DEL") = del_shen & "/" & to_shen
                                    dr_temp("UNIT_RATE_AP") = dv_rule.ToTable.Select(search)(0)("AP_AMOUNT")
                                    dr_temp("ESTIMATE_VALUE2") = dv_rule.ToTable.Select(search)(0)("ESTIMATE_VALUE2")
                                    dr_temp("CONTRACT_ID2") = currContractID
                                End If
                            End If
                        End If

                    End If
                End If

            Next
            ' Counts the combos that got a contract ID in this pass, meaning those priced by some
            ' rule.
            Console.WriteLine("匹配到:" & dt.Select("CONTRACT_ID2>0").Length)

        Catch ex As Exception
            ' One exception ends pricing for the remaining combos of this supplier contract and
            ' skips the match count line above. Combos already priced still reach
            ' UpdateUnitRateAp.
            UIProxy.ExeSql("insert into s_error values(PK_ID.NEXTVAL,SYSDATE,'供应商合同" & SqlStr(ex.Message) & "')")
        End Try

    End Sub

    ''' <summary>
    ''' Resolves an address to province, city and district through the ByRef outputs. It reads the
    ''' S_API_ADDRESS cache first and otherwise asks the map suggestion service, whose answer is
    ''' then cached. RunData and RunData2 call it four times per combo, so an address that repeats
    ''' is served from the cache after its first lookup.
    ''' </summary>
    Public Sub getApiAddress(ByVal address As String, ByRef qu As String, ByRef city As String, ByRef shen As String)
        ' The cache is checked first. When an address has several rows, the first row returned is
        ' used.
        Dim dt = UIProxy.GetDataSet("S_API_ADDRESS", " and ADDRESS='" & SqlStr(address) & "'").Tables(0)
        ' Cached NULL columns read as empty strings through ToString, so a cached failed lookup
        ' yields empty outputs.
        If dt.Rows.Count > 0 Then
            shen = dt.Rows(0)("SHEN").ToString
            city = dt.Rows(0)("CITY").ToString
            qu = dt.Rows(0)("QU").ToString

        Else '需要调用百度api 查询该地址内容

            ' The key and the base URL are read from configuration on every cache miss. The
            ' output=json parameter requests the JSON reply parsed below.
            Dim ak As String = GetGmConfig(CTMS.Common.GmConfig.POL_API_KEY)
            Dim uri2 As New Uri(GetGmConfig(CTMS.Common.GmConfig.POL_API_URL) & "/place/v2/suggestion?query=" & address & "&region=一&city_limit=false&output=json&ak=" & ak)
            Dim Req2 As System.Net.HttpWebRequest = Net.WebRequest.CreateDefault(uri2)
            Req2.Method = "GET"
            ' GetResponse throws on a failed request. The exception leaves this method and ends
            ' the caller's loop through its catch.
            Dim Res2 As System.Net.HttpWebResponse = Req2.GetResponse()
            ' The response stream is closed in the Finally whether or not ReadToEnd succeeds.
            Dim resStream2 As System.IO.Stream = Res2.GetResponseStream
            Dim resReader2 As New System.IO.StreamReader(resStream2)
            Dim Res2str As String
            Try
                Res2str = resReader2.ReadToEnd()
            Finally
                resStream2.Close()
            End Try
            Dim myJavaScriptSerializer As New System.Web.Script.Serialization.JavaScriptSerializer()
            ' DeserializeObject turns a JSON object into a Dictionary(Of String, Object) and a
            ' JSON array into Object(). The later .length and (0)("province") calls are late-bound
            ' on Object, so they compile only with Option Strict Off and resolve at run time.
            Dim resJson As Dictionary(Of String, Object) = myJavaScriptSerializer.DeserializeObject(Res2str)
            ' Only a reply with status "0" and at least one result is used. Otherwise the ByRef
            ' outputs keep the values passed in.
            If resJson("status").ToString = "0" AndAlso resJson("result").length > 0 Then

                ' Only the first suggestion is taken, so an ambiguous address resolves to whatever
                ' the service ranks first.
                shen = resJson("result")(0)("province")
                ' A JSON null in the reply becomes Nothing here, and SqlStr then writes it as an
                ' empty string in the cache insert.
                city = resJson("result")(0)("city")
                qu = resJson("result")(0)("district")
            End If

            ' This row is written whether or not the service returned a result. On a failed lookup
            ' it stores the values passed in, which are empty for every caller here. Later runs
            ' then hit this cache row and never query the service for that address again while the
            ' row exists.
            Dim sql As String = "INSERT INTO S_API_ADDRESS COLUMNS(INTER_ID,ADDRESS,QU,CITY,SHEN) " _
                & "VALUES(PK_ID.NEXTVAL,'" & SqlStr(address) & "','" & SqlStr(qu) & "','" & SqlStr(city) & "','" & SqlStr(shen) & "') "
            ' The insert takes its key from the PK_ID sequence. Every value passes through SqlStr,
            ' so a quote inside an address does not end the literal.
            UIProxy.ExeSql(sql)
        End If
    End Sub

    ''' <summary>
    ''' Fills S_API_ADDRESS for each FROM_CITY and TO_CITY in IFM_PRE_LIST that has no cache row
    ''' yet. It then recomputes the province columns FROM_SHEN and SHEN on every IFM_PRE_LIST row
    ''' from that cache. It uses the same suggestion service and reply handling as getApiAddress,
    ''' but inserts a cache row only for a successful reply.
    ''' </summary>
    Sub getProvince()
        Console.WriteLine("检查未匹配S_API_ADDRESS的城市")
        '获取不存在 S_API_ADDRESS 的城市
        Dim sql As String = "SELECT DISTINCT FROM_CITY FROM IFM_PRE_LIST WHERE FROM_CITY NOT IN(SELECT ADDRESS FROM S_API_ADDRESS)"
        Dim ds1 As DataSet = UIProxy.ExecuteQuery("CommonBiz", "GetDataBySql", New Object() {sql})
        sql = "SELECT DISTINCT TO_CITY FROM IFM_PRE_LIST WHERE TO_CITY NOT IN(SELECT ADDRESS FROM S_API_ADDRESS)"
        Dim ds2 As DataSet = UIProxy.ExecuteQuery("CommonBiz", "GetDataBySql", New Object() {sql})
        ' count equals the number of entries placed in city_s below, duplicates included.
        Dim count As Integer = ds1.Tables(0).Rows.Count + ds2.Tables(0).Rows.Count
        Console.WriteLine("未匹配城市数量：" & count)
        If count > 0 Then
            Console.WriteLine("查询baiduAPI，写入S_API_ADDRESS")
            ' The two lists are combined without removing duplicates. A city that appears both as
            ' FROM_CITY and as TO_CITY is queried and inserted twice.
            Dim city_s As String() = {}
            For Each dr As DataRow In ds1.Tables(0).Rows
                ' The array grows by one slot per city, so city_s ends up holding all FROM_CITY
                ' values followed by all TO_CITY values.
                Array.Resize(city_s, city_s.Length + 1)
                city_s(city_s.Length - 1) = dr("FROM_CITY").ToString
            Next
            For Each dr As DataRow In ds2.Tables(0).Rows
                Array.Resize(city_s, city_s.Length + 1)
                city_s(city_s.Length - 1) = dr("TO_CITY").ToString
            Next
            ' The key is read once for the whole loop, while the base URL is read again for each
            ' city.
            Dim ak As String = GetGmConfig(CTMS.Common.GmConfig.POL_API_KEY)
            ' city_s.Count is the LINQ count over the array and equals its Length.
            For i As Integer = 0 To city_s.Count - 1
                ' count equals the number of entries in city_s, so the progress line ends at
                ' count/count.
                Console.WriteLine(i + 1 & "/" & count)
                Dim uri2 As New Uri(GetGmConfig(CTMS.Common.GmConfig.POL_API_URL) & "/place/v2/suggestion?query=" & city_s(i) & "&region=一&city_limit=false&output=json&ak=" & ak)
                Dim Req2 As System.Net.HttpWebRequest = Net.WebRequest.CreateDefault(uri2)
                Req2.Method = "GET"
                ' A failed request throws out of getProvince, so the remaining cities and the
                ' IFM_PRE_LIST refresh below are skipped for this run. Main prints the message and
                ' moves on to exeSQLplan.
                Dim Res2 As System.Net.HttpWebResponse = Req2.GetResponse()
                Dim resStream2 As System.IO.Stream = Res2.GetResponseStream
                Dim resReader2 As New System.IO.StreamReader(resStream2)
                Dim Res2str As String
                Try
                    Res2str = resReader2.ReadToEnd()
                Finally
                    resStream2.Close()
                End Try
                Dim myJavaScriptSerializer As New System.Web.Script.Serialization.JavaScriptSerializer()
                Dim resJson As Dictionary(Of String, Object) = myJavaScriptSerializer.DeserializeObject(Res2str)
                ' Only successful lookups are stored here. A city the service cannot resolve stays
                ' outside S_API_ADDRESS and is queried again on every run.
                If resJson("status").ToString = "0" AndAlso resJson("result").length > 0 Then
                    Dim qu As String
                    Dim city As String
                    Dim shen As String
                    shen = resJson("result")(0)("province")
                    city = resJson("result")(0)("city")
                    qu = resJson("result")(0)("district")
                    Dim sql3 As String = "INSERT INTO S_API_ADDRESS COLUMNS(INTER_ID,ADDRESS,QU,CITY,SHEN) " _
                        & "VALUES(PK_ID.NEXTVAL,'" & SqlStr(city_s(i)) & "','" & SqlStr(qu) & "','" & SqlStr(city) & "','" & SqlStr(shen) & "') "
                    ' Each city is inserted as soon as it resolves, so cities handled before a
                    ' later failure stay cached.
                    UIProxy.ExeSql(sql3)
                End If
            Next
        End If
        Console.WriteLine("刷IFM_PRE_LIST")
        '刷新 IFM_PRE_LIST 的省区分 
        '判断列是否添加
        sql = "SELECT COUNT(*) FROM USER_TAB_COLUMNS WHERE TABLE_NAME = 'IFM_PRE_LIST' AND COLUMN_NAME='FROM_SHEN'"
        ' The count comes back as text, and "1" means the column exists.
        Dim from_shen_count As String = UIProxy.GetSingleValBySQL(sql)

        sql = "SELECT COUNT(*) FROM USER_TAB_COLUMNS WHERE TABLE_NAME = 'IFM_PRE_LIST' AND COLUMN_NAME='SHEN'"
        Dim shen_count As String = UIProxy.GetSingleValBySQL(sql)
        ' Any answer other than "1", including "0", leads to the ALTER branch.
        If from_shen_count = "1" Then
            ' The UPDATE has no WHERE, so every row is rewritten. A row whose FROM_CITY has no
            ' S_API_ADDRESS entry gets NULL. rownum = 1 keeps the subquery to one row when an
            ' address has several cache rows.
            sql = "UPDATE IFM_PRE_LIST SET FROM_SHEN=(SELECT SHEN FROM S_API_ADDRESS WHERE ADDRESS=IFM_PRE_LIST.FROM_CITY and rownum = 1)"
            UIProxy.ExeSql(sql)
        Else
            ' FROM_SHEN is created on the first run where it is missing, then filled the same way.
            sql = "alter table IFM_PRE_LIST add FROM_SHEN VARCHAR2(50) "
            ' The ALTER TABLE runs first, so the column exists before the UPDATE below fills it.
            UIProxy.ExeSql(sql)
            sql = "UPDATE IFM_PRE_LIST SET FROM_SHEN=(SELECT SHEN FROM S_API_ADDRESS WHERE ADDRESS=IFM_PRE_LIST.FROM_CITY and rownum = 1)"
            UIProxy.ExeSql(sql)
        End If

        ' SHEN is updated only if it already exists. It is never added here.
        If shen_count = "1" Then
            ' There is no WHERE here either, so rows whose TO_CITY is not cached get NULL.
            sql = "UPDATE IFM_PRE_LIST SET SHEN=(SELECT SHEN FROM S_API_ADDRESS WHERE ADDRESS=IFM_PRE_LIST.TO_CITY and rownum = 1)"
            UIProxy.ExeSql(sql)
        End If


    End Sub
End Module
