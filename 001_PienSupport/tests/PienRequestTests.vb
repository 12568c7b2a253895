Imports Newtonsoft.Json.Linq

Public Class PienRequestTests
    <Fact>
    Public Sub RequestTextCarriesTheCurrentPatientInsurancesAndPlans()
        SampleData.Fill()

        Dim root As JObject = JObject.Parse(GetPienRequest().ToJSONString(False, False))
        Dim plan As JToken = root("treatmentPlan")
        Assert.Equal("1234", plan("patient")("reference").ToString())
        Assert.Equal("1985-03-05", plan("patient")("birthDate").ToString())
        Assert.Equal({"3311", "0203"}, plan("insurances").Select(Function(i) i("packageIdentifier")("uzovi").ToString()))
        Assert.Equal("TAND 2", plan("insurances")(1)("packageIdentifier")("packageCode").ToString())
        Assert.Equal("2027-12-15", plan("insurances")(1)("endDate").ToString())
        Assert.Equal({"V21", "C003", "X10", "M01"}, plan("transactions").Select(Function(t) t("product")("productCode").ToString()))
        Dim firstTreatment As JToken = plan("transactions")(0)
        Assert.Equal("16", firstTreatment("elementNumber").ToString())
        Assert.Equal(4550, CInt(firstTreatment("unitPrice")))
        Assert.Equal(1250, CInt(plan("transactions")(1)("materialCosts")))
        Assert.True(CBool(plan("transactions")(3)("done")))

        Dim policyOnly As JObject = JObject.Parse(GetPienRequest().ToJSONString(True, False))
        Assert.Empty(policyOnly("treatmentPlan")("transactions"))
        Assert.Equal(2, policyOnly("treatmentPlan")("insurances").Count())

        ' Sorted within each plan by ItemID, then by Element descending.
        Dim sorted As JObject = JObject.Parse(GetPienRequest().ToJSONString(False, True))
        Assert.Equal({"21", "11", "16", ""}, sorted("treatmentPlan")("transactions").Select(Function(t) t("elementNumber").ToString()))
    End Sub
End Class
