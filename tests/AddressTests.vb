Public Class AddressTests
    Public Sub New()
        Reset()
    End Sub

    ' A cached address is read from S_API_ADDRESS; an uncached one is answered by the map service and
    ' cached; one the service can't place is cached with empty values.
    <Fact>
    Public Sub AddressFromCacheElseMapService()
        Insert("S_API_ADDRESS", "INTER_ID", 1, "ADDRESS", "上海安亭", "QU", "缓存区", "CITY", "缓存市", "SHEN", "缓存省")
        Dim qu = "", city = "", shen = ""
        Module1.getApiAddress("上海安亭", qu, city, shen)
        Assert.Equal({"缓存区", "缓存市", "缓存省"}, {qu, city, shen})
        Module1.getApiAddress("苏州工业园区", qu, city, shen)
        Assert.Equal({"苏州工业园区", "苏州市", "江苏省"}, {qu, city, shen})
        qu = "" : city = "" : shen = ""
        Module1.getApiAddress("火星基地", qu, city, shen)
        Assert.Equal({"", "", ""}, {qu, city, shen})
        Assert.Equal("上海安亭,缓存省;苏州工业园区,江苏省;火星基地,", Value("select group_concat(ADDRESS || ',' || SHEN order by INTER_ID separator ';') from S_API_ADDRESS"))
    End Sub

    ' Uncached FROM_CITY and TO_CITY values are looked up and stored, those the service can't place
    ' are not; FROM_SHEN is added on the first run, and FROM_SHEN and SHEN are filled from the cache.
    <Fact>
    Public Sub ProvinceRefresh()
        Exec("alter table IFM_PRE_LIST drop column if exists FROM_SHEN")
        AddShipment(1, "客户A", "大众", "朗逸", "上海安亭", "北京", "上海", "成都")
        AddShipment(2, "客户A", "大众", "朗逸", "上海安亭", "北京", "火星", "宁波")

        Module1.getProvince()

        Assert.Equal("上海,上海市;宁波,浙江省;成都,四川省", Value("select group_concat(ADDRESS || ',' || SHEN order by ADDRESS separator ';') from S_API_ADDRESS"))
        Assert.Equal({"上海市", "四川省", "", "浙江省"}, {Shipment(1)("FROM_SHEN"), Shipment(1)("SHEN"), Shipment(2)("FROM_SHEN").ToString, Shipment(2)("SHEN")})

        Exec("update S_API_ADDRESS set SHEN = @p0 where ADDRESS = @p1", "沪", "上海")
        Module1.getProvince()

        Assert.Equal("沪", Shipment(1)("FROM_SHEN"))
        Assert.Equal("3", Value("select count(*) from S_API_ADDRESS"))
    End Sub
End Class
