' Binds a service-days JSON reply. GarrolorServiceDaysResponse is the top level and holds zone,
' depot and cutoff details plus a "days" list of GarrolorDeliveryDay entries. Each day can in turn
' carry an array of GarrolorDeliveryWindow entries under "deliveryWindow". Window start and end
' times stay as strings, while a day's nextDeliveryDate and the response's cutoffTime are turned
' into DateTime values by Newtonsoft.Json.
Namespace GARROLOR_API.Responses
    Public Class GarrolorDeliveryWindow

        <Newtonsoft.Json.JsonProperty("period")>
        Public Property Period As String

        ''' <summary>
        ''' StartsAt and EndsAt keep the raw JSON text, and no time parsing happens here, so any
        ''' comparison on them needs its own parsing step.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty("startsAt")>
        Public Property StartsAt As String

        <Newtonsoft.Json.JsonProperty("endsAt")>
        Public Property EndsAt As String

        <Newtonsoft.Json.JsonProperty("deliveriesCount")>
        Public Property DeliveriesCount As Integer

    End Class

    Public Class GarrolorDeliveryDay

#Region " Private Members "
        <Newtonsoft.Json.JsonProperty("day")>
        Public Property Day As String

        <Newtonsoft.Json.JsonProperty("period")>
        Public Property Period As String

        <Newtonsoft.Json.JsonProperty("nextDeliveryDate")>
        Public Property NextDeliveryDate As DateTime

        <Newtonsoft.Json.JsonProperty("deliveriesCount")>
        Public Property DeliveriesCount As Integer

        ''' <summary>
        ''' This is an array rather than a list, and like the days list it is Nothing when the key
        ''' is absent from the reply.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty("deliveryWindow")>
        Public Property DeliveryWindow As GarrolorDeliveryWindow()
#End Region

    End Class

    ''' <summary>
    ''' The JSON "days" array binds to GarrolorDeliveryDays. When the reply omits it, the list is
    ''' Nothing, not empty.
    ''' </summary>
    Public Class GarrolorServiceDaysResponse

        <Newtonsoft.Json.JsonProperty("id")>
        Public Property Id As Integer

        <Newtonsoft.Json.JsonProperty("zone")>
        Public Property Zone As String

        <Newtonsoft.Json.JsonProperty("zoneCode")>
        Public Property ZoneCode As String

        <Newtonsoft.Json.JsonProperty("sortCode")>
        Public Property SortCode As String

        <Newtonsoft.Json.JsonProperty("depot")>
        Public Property Depot As String

        <Newtonsoft.Json.JsonProperty("depotState")>
        Public Property DepotState As String

        <Newtonsoft.Json.JsonProperty("cutoffDays")>
        Public Property CutoffDays As Integer

        ''' <summary>
        ''' A value that cannot be read as a date makes deserialization fail, and an absent key
        ''' leaves DateTime.MinValue.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty("cutoffTime")>
        Public Property CutoffTime As DateTime

        <Newtonsoft.Json.JsonProperty("days")>
        Public Property GarrolorDeliveryDays As System.Collections.Generic.List(Of GarrolorDeliveryDay)

        <Newtonsoft.Json.JsonProperty("schedule")>
        Public Property Schedule As String()
    End Class

End Namespace
