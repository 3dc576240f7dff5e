Imports System.Reflection

Public Class GeneralTasksTests

    ''' <summary>
    ''' Keeps PCS settings in a plain dictionary so a test can hand ConfigProxy raw strings. A
    ''' missing key reads as Nothing. The SMS side always reads Nothing and drops every write.
    ''' </summary>
    Private Class ConfigValues
        Implements IPluginConfigService
        Public ReadOnly Values As New Dictionary(Of String, String)

        Public Property PcsConfigValue(strKey As String) As String Implements IPluginConfigService.PcsConfigValue
            Get
                Return If(Values.ContainsKey(strKey), Values(strKey), Nothing)
            End Get
            Set(value As String)
                Values(strKey) = value
            End Set
        End Property

        Public Property SmsConfigValue(strKey As String) As String Implements IPluginConfigService.SmsConfigValue
            Get
                Return Nothing
            End Get
            Set(value As String)
            End Set
        End Property
    End Class

    <Fact>
    Public Sub ListsEveryTaskOfThePart()
        ' Takes every type in ConfigProxy's assembly that can be assigned to IScheduledTask2 and
        ' reads the name from its ScheduledTask2Attribute. A matching type without the attribute
        ' makes .Name throw, so each task must carry it.
        Dim lstNames = GetType(ConfigProxy).Assembly.GetTypes().
            Where(Function(t) GetType(IScheduledTask2).IsAssignableFrom(t)).
            Select(Function(t) t.GetCustomAttribute(Of ScheduledTask2Attribute)().Name).ToList()

        ' Distinct counts a name once, so two tasks sharing one name count as one of the 28.
        Assert.Equal(28, lstNames.Distinct().Count())
        Assert.Contains("Send To HQ Sales Weekly Report", lstNames)
        ' Names are matched exactly as the attribute spells them.
        Assert.Contains("Print Batc Label", lstNames)
        Assert.Contains("Update Pallets Cartons Sold", lstNames)
    End Sub

    <Fact>
    Public Sub SchemaSourceHandsOverBothSchemas()
        Dim dssSource As New DatabaseSchemaSource()

        ' Each schema is parsed as XML whose root holds Table elements; only their Name attributes
        ' are compared.
        Dim lstPcs = XElement.Parse(dssSource.GetPcsDatabaseSchemaXml()).Elements("Table").Select(Function(x) x.@Name).ToList()
        Dim lstSms = XElement.Parse(dssSource.GetSmsDatabaseSchemaXml()).Elements("Table").Select(Function(x) x.@Name).ToList()

        Assert.Contains("EmailQueue", lstPcs)
        Assert.Contains("CompletedRemoteHQOrders", lstPcs)
        Assert.Contains("Replenishment", lstSms)
    End Sub

    <Fact>
    Public Sub ConfigProxyParsesSettingsAndKeepsDefaultsForBlankKeys()
        Dim cvConfig As New ConfigValues()
        cvConfig.Values("DefaultHQWebService") = "http://127.0.0.1:8080/PCSWebServices.asmx"
        ' As asserted below, "yes" reads as True while "on" for SMTPStartTLS reads as False.
        cvConfig.Values("ErrorLogSending") = "yes"
        cvConfig.Values("SMTPStartTLS") = "on"
        ' A number that cannot be parsed gives 0, while a blank value keeps the default, 0.1 for
        ' DefaultSaleTax. SMTPPort, never set, keeps 587.
        cvConfig.Values("DefaultPalletLabelQTY") = "abc"
        cvConfig.Values("DefaultSaleTax") = ""

        Dim cpProxy As New ConfigProxy(cvConfig)

        Assert.Equal("http://127.0.0.1:8080/PCSWebServices.asmx", cpProxy.DefaultHQWebService)
        Assert.True(cpProxy.ErrorLogSending)
        Assert.False(cpProxy.SMTPStartTLS)
        Assert.Equal(0, cpProxy.DefaultPalletLabelQTY)
        Assert.Equal(0.1F, cpProxy.DefaultSaleTax)
        Assert.Equal(587, cpProxy.SMTPPort)
    End Sub

End Class
