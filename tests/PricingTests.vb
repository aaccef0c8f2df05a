''' <summary>
''' Checks the receivable pass (exeFreightAR) and the payable pass (exeFreightAP) of Module1 against
''' rows built directly in the database, then reads IFM_PRE_LIST and S_AUTO_LOG back to see what
''' they wrote. The constructor resets every table and caches the district, city and province of
''' each address used, so the pass can resolve places from S_API_ADDRESS. Each test adds contracts
''' first, then rules that point at them by CONTRACT_ID, then shipments. The asserts set the
''' expected behaviour: which rule level matches, how "/" lists are read, which price fields may be
''' overwritten, and that a failing pass writes to S_ERROR.
''' </summary>
Public Class PricingTests
    Public Sub New()
        Reset()
        CacheAddresses()
    End Sub

    <Fact>
    Public Sub ReceivablePricingFillsShipmentsAndLogsThem()
        AddContract(1, 0, "客户A", "大众")
        AddRule(1, 1, "大众", "", "市", "POL_CITY", "上海市", "省", "DEL_PROVINCE", "江苏省", 100)
        AddShipment(1, "客户A", "大众", "朗逸", "上海安亭", "苏州工业园区", "上海", "苏州")
        AddShipment(2, "客户A", "大众", "朗逸", "上海安亭", "苏州工业园区", "上海", "苏州")
        AddShipment(3, "客户A", "大众", "朗逸", "上海安亭", "苏州工业园区", "上海", "苏州")
        ' Only car 3 gets a TAX_ID, and it is expected to stay unpriced, so the pass must skip
        ' shipments that already have one.
        Exec("update IFM_PRE_LIST set TAX_ID = 1 where CAR_ID = 3")

        Module1.exeFreightAR()

        For Each carId In {1, 2}
            Dim row = Shipment(carId)
            ' Rule 1 matches because POL 上海安亭 is cached with city 上海市, which meets POL_CITY at
            ' level 市. DEL 苏州工业园区 is cached with province 江苏省, which meets DEL_PROVINCE. Its
            ' amount of 100 lands in all four receivable price fields.
            Assert.Equal({100D, 100D, 100D, 100D}, {row("UNIT_RATE"), row("PRICE_HS"), row("PRICE_BHS"), row("ESTIMATE_VALUE")})
            Assert.Equal({"上海市", "江苏省", "1"}, {row("FREIGHT_POL").ToString, row("FREIGHT_DEL").ToString, row("CONTRACT_ID").ToString})
        Next
        Assert.Equal(DBNull.Value, Shipment(3)("UNIT_RATE"))
        ' Receivable log rows carry AR_AP 0 and a two-decimal amount, for example 100.00. Car 3 is
        ' absent because it was skipped.
        Assert.Equal("1,VIN1,0,100.00;2,VIN2,0,100.00", Value("select group_concat(CAR_ID || ',' || VIN || ',' || AR_AP || ',' || AMOUNT order by CAR_ID separator ';') from S_AUTO_LOG"))
    End Sub

    <Fact>
    Public Sub PayablePricingFillsShipmentsOfTheSupplier()
        AddContract(2, 1, "承运商甲", "大众")
        AddRule(1, 2, "大众", "", "省", "POL_PROVINCE", "上海市", "市", "DEL_CITY", "苏州市", 80)
        AddShipment(1, "客户A", "大众", "朗逸", "上海安亭", "苏州工业园区", "上海", "苏州")
        ' TRANS_ID 2 is 承运商乙 in Reset, not the supplier 承运商甲 on contract 2, so car 2 is expected
        ' to get no payable price.
        AddShipment(2, "客户A", "大众", "朗逸", "上海安亭", "苏州工业园区", "上海", "苏州", transId:=2)

        Module1.exeFreightAP()

        Dim row = Shipment(1)
        Assert.Equal({80D, 80D}, {row("UNIT_RATE_AP"), row("ESTIMATE_VALUE2")})
        ' The payable destination is expected as the matched value written twice with "/" between,
        ' as with 北京/北京 in PricedFieldsKept.
        Assert.Equal({"上海市", "苏州市/苏州市", "2"}, {row("FREIGHT_POL2").ToString, row("FREIGHT_DEL2").ToString, row("CONTRACT_ID2").ToString})
        Assert.Equal(DBNull.Value, Shipment(2)("UNIT_RATE_AP"))
        Assert.Equal("1,1,80.00", Value("select group_concat(CAR_ID || ',' || AR_AP || ',' || AMOUNT) from S_AUTO_LOG"))
    End Sub

    ' Origin levels are tried from exact to province, each with its destination levels; a level whose
    ' rules match no destination falls through. POL or FROM_CITY can match the origin, DEL or TO_CITY
    ' the destination. A combo that no rule matches stays empty and gets no log row.
    <Fact>
    Public Sub OriginAndDestinationLevels()
        AddContract(1, 0, "客户A", "大众")
        AddContract(2, 1, "承运商甲", "大众")
        For Each contractId In {1, 2}
            ' Rule ids 11 to 14 go to contract 1 and 21 to 24 to contract 2, so both passes see
            ' the same rules and must give each car the same amount.
            Dim r = contractId * 10
            AddRule(r + 1, contractId, "大众", "", "完全匹配", "POL", "上海安亭", "完全匹配", "DEL", "北京", 1)
            AddRule(r + 2, contractId, "大众", "", "完全匹配", "POL", "上海安亭", "省", "DEL_PROVINCE", "江苏省", 2)
            AddRule(r + 3, contractId, "大众", "", "省", "POL_PROVINCE", "上海市", "区县", "DEL_DISTRICT", "武侯区", 3)
            AddRule(r + 4, contractId, "大众", "", "市", "POL_CITY", "杭州市", "市", "DEL_CITY", "苏州市", 4)
        Next
        AddShipment(1, "客户A", "大众", "朗逸", "上海安亭", "北京", "上海", "北京")
        AddShipment(2, "客户A", "大众", "速腾", "上海安亭", "苏州工业园区", "上海", "苏州")
        AddShipment(3, "客户A", "大众", "帕萨特", "上海安亭", "成都武侯", "上海", "成都")
        AddShipment(4, "客户A", "大众", "途观", "宁波北仑", "苏州工业园区", "杭州", "苏州")
        AddShipment(5, "客户A", "大众", "宝来", "宁波北仑", "北京", "宁波", "北京")

        Module1.exeFreightAR()
        Module1.exeFreightAP()

        ' Car 1 matches exact to exact (1). Car 2 has an exact origin with province 江苏省 (2). Car
        ' 3's exact-origin rules have no 成都 destination, so it falls to province 上海市 with district
        ' 武侯区 (3). Car 4 matches 杭州市 only through FROM_CITY 杭州 (4). Car 5 matches nothing. That
        ' gives 4 cars times 2 passes, so 8 log rows.
        For carId = 1 To 4
            Assert.Equal(CDec(carId), CDec(Shipment(carId)("UNIT_RATE")))
            Assert.Equal(CDec(carId), CDec(Shipment(carId)("UNIT_RATE_AP")))
        Next
        Assert.Equal({"上海安亭", "江苏省", "上海市", "武侯区"}, {Shipment(2)("FREIGHT_POL"), Shipment(2)("FREIGHT_DEL"), Shipment(3)("FREIGHT_POL"), Shipment(3)("FREIGHT_DEL")})
        Assert.Equal(DBNull.Value, Shipment(5)("UNIT_RATE"))
        Assert.Equal(DBNull.Value, Shipment(5)("UNIT_RATE_AP"))
        Assert.Equal("8", Value("select count(*) from S_AUTO_LOG"))
        Assert.Equal("0", Value("select count(*) from S_AUTO_LOG where CAR_ID = 5"))
    End Sub

    ' Contract and rule brands, rule models and payable rule customers are "/"-separated lists; an
    ' empty model or customer list takes all.
    <Fact>
    Public Sub BrandModelAndCustomerLists()
        AddContract(1, 0, "客户A", "大众/丰田")
        AddRule(1, 1, "大众/丰田", "朗逸/卡罗拉", "完全匹配", "POL", "上海安亭", "完全匹配", "DEL", "北京", 1)
        AddRule(2, 1, "大众", "", "省", "POL_PROVINCE", "上海市", "省", "DEL_PROVINCE", "北京市", 2)
        AddContract(2, 1, "承运商甲", "大众")
        AddRule(3, 2, "大众", "", "完全匹配", "POL", "上海安亭", "完全匹配", "DEL", "北京", 3, customer:="客户A/客户B")
        AddShipment(1, "客户A", "大众", "朗逸", "上海安亭", "北京", "上海", "北京")
        AddShipment(2, "客户A", "丰田", "卡罗拉", "上海安亭", "北京", "上海", "北京")
        AddShipment(3, "客户A", "大众", "帕萨特", "上海安亭", "北京", "上海", "北京")
        AddShipment(4, "客户A", "丰田", "凯美瑞", "上海安亭", "北京", "上海", "北京")
        AddShipment(5, "客户A", "本田", "朗逸", "上海安亭", "北京", "上海", "北京")
        AddShipment(6, "客户C", "大众", "朗逸", "上海安亭", "北京", "上海", "北京")

        Module1.exeFreightAR()
        Module1.exeFreightAP()

        ' Car 3's model 帕萨特 is not in 朗逸/卡罗拉, so it falls to rule 2, whose empty model list takes
        ' all (2). Car 4 (丰田 凯美瑞) finds no rule: rule 1 lacks its model and rule 2 is 大众 only. Car
        ' 5's brand 本田 is not on the contract.
        Assert.Equal({1D, 1D, 2D}, {Shipment(1)("UNIT_RATE"), Shipment(2)("UNIT_RATE"), Shipment(3)("UNIT_RATE")})
        Assert.Equal(DBNull.Value, Shipment(4)("UNIT_RATE"))
        Assert.Equal(DBNull.Value, Shipment(5)("UNIT_RATE"))
        Assert.Equal(3D, CDec(Shipment(3)("UNIT_RATE_AP")))
        ' Car 6's customer 客户C is not in rule 3's list 客户A/客户B. Car 3 still gets 3 because rule 3
        ' has no model list.
        Assert.Equal(DBNull.Value, Shipment(6)("UNIT_RATE_AP"))
    End Sub

    ' Only empty price fields are filled; a shipment with all of them set gets no log row.
    <Fact>
    Public Sub PricedFieldsKept()
        AddContract(1, 0, "客户A", "大众")
        AddContract(2, 1, "承运商甲", "大众")
        AddRule(1, 1, "大众", "", "完全匹配", "POL", "上海安亭", "完全匹配", "DEL", "北京", 7)
        AddRule(2, 2, "大众", "", "完全匹配", "POL", "上海安亭", "完全匹配", "DEL", "北京", 7)
        AddShipment(1, "客户A", "大众", "朗逸", "上海安亭", "北京", "上海", "北京")
        AddShipment(2, "客户A", "大众", "速腾", "上海安亭", "北京", "上海", "北京")
        ' Car 1 keeps its preset 50s but gets 7 in the empty PRICE_HS and ESTIMATE_VALUE2, so it
        ' is logged once per side. Car 2 has every field set, so it gets neither place nor log
        ' row.
        Exec("update IFM_PRE_LIST set UNIT_RATE = 50, UNIT_RATE_AP = 50 where CAR_ID = 1")
        Exec("update IFM_PRE_LIST set UNIT_RATE = 50, PRICE_HS = 50, PRICE_BHS = 50, ESTIMATE_VALUE = 50, UNIT_RATE_AP = 50, ESTIMATE_VALUE2 = 50 where CAR_ID = 2")

        Module1.exeFreightAR()
        Module1.exeFreightAP()

        Dim row = Shipment(1)
        Assert.Equal({50D, 7D, 50D, 7D}, {row("UNIT_RATE"), row("PRICE_HS"), row("UNIT_RATE_AP"), row("ESTIMATE_VALUE2")})
        Assert.Equal({"上海安亭", "北京/北京"}, {row("FREIGHT_POL2"), row("FREIGHT_DEL2")})
        Assert.Equal({DBNull.Value, DBNull.Value}, {Shipment(2)("FREIGHT_POL"), Shipment(2)("FREIGHT_POL2")})
        Assert.Equal("1,0;1,1", Value("select group_concat(CAR_ID || ',' || AR_AP order by AR_AP separator ';') from S_AUTO_LOG"))
    End Sub

    <Fact>
    Public Sub FailingPassWritesError()
        AddContract(1, 0, "客户A", "大众")
        AddContract(2, 1, "承运商甲", "大众")
        ' GRID_BIZ_TYPE is not emptied by Reset, so its BIZ_SQL is saved here and restored in
        ' Finally. The update has no where clause, so every biz type is pointed at the missing
        ' table.
        Dim bizSql = Value("select BIZ_SQL from GRID_BIZ_TYPE where BIZ_TYPE = @p0", "运费结算")
        Exec("update GRID_BIZ_TYPE set BIZ_SQL = @p0", "select * from NO_SUCH_TABLE where 1=1")
        Try
            Module1.exeFreightAR()
            Module1.exeFreightAP()
        Finally
            Exec("update GRID_BIZ_TYPE set BIZ_SQL = @p0", bizSql)
        End Try

        ' Each pass is expected to end in one S_ERROR row naming the missing table, two in all.
        Assert.Equal("2", Value("select count(*) from S_ERROR where MESSAGE like @p0", "%no_such_table%"))
    End Sub
End Class
