Imports System.Xml

''' <summary>
''' Link, check, unlink and upload through TLHealthVault, on the stand-in store in a temp folder.
''' </summary>
Public Class HealthVaultTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh folder for each instance holds the store and the database.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "hel-hv-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly userID As Long

    Public Sub New()
        Directory.CreateDirectory(dir)
        ' The store lives under dir; Dispose clears the variable again.
        Environment.SetEnvironmentVariable("HEALTHVAULT_STORE", Path.Combine(dir, "store"))
        ' The HealthVault calls and frmMain.SaveUserHealthVaultIds read the database from this
        ' global.
        gdDatabaseFilename = Path.Combine(dir, "hv.sdf")
        Assert.True(CreateDatabase(gdDatabaseFilename))
        userID = CreateNewUser(1, gdDatabaseFilename)
        DefaultHealthVault()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("HEALTHVAULT_STORE", Nothing)
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>Links as the Link menu does, then forgets the ids so they must come back from Users.</summary>
    Private Sub Link()
        Assert.Equal(TLConstants.HealthVaultResult.NoError, ProvisionHealthVault())
        ' Saves the ids that provisioning left in the globals.
        frmMain.SaveUserHealthVaultIds(userID, ghvLastPerson.ToString, ghvLastRecord.ToString, ghvLastApp.ToString)
        ' Clearing them forces later steps to read the ids back from Users.
        ghvLastPerson = Guid.Empty : ghvLastRecord = Guid.Empty : ghvLastApp = Guid.Empty
    End Sub

    ''' <summary>A one-row measurement source; Nothing stands for a null column.</summary>
    Private Shared Function Reading(weight As Object, bone As Object, fatMass As Object, fatPct As Object, waterMass As Object, waterPct As Object) As BindingSource
        Dim t As New DataTable
        t.Columns.Add("MeasDateTime", GetType(DateTime))
        ' A fixed reading time, checked against the weight's "when".
        Dim values As New List(Of Object) From {New DateTime(2024, 3, 5, 7, 30, 0)}
        For Each c In {"Weight", "BoneMass", "FatMass", "BodyFatPercent", "BodyWaterMass", "BodyWaterPercent"}
            t.Columns.Add(c, GetType(Double))
        Next
        For Each v In {weight, bone, fatMass, fatPct, waterMass, waterPct}
            ' Nothing becomes DBNull so the column reads as null.
            values.Add(If(v Is Nothing, DBNull.Value, v))
        Next
        t.Rows.Add(values.ToArray())
        Return New BindingSource(t, "")
    End Function

    ''' <summary>The items in the linked record's folder of the store.</summary>
    Private Function StoredItems() As List(Of XElement)
        ' Reloads ghvLastRecord from Users; it names the record's folder in the store.
        Assert.True(GetUserHealthVaultInfo(userID))
        ' Each stored item is one XML file in that folder.
        Return Directory.GetFiles(Path.Combine(dir, "store", "records", ghvLastRecord.ToString), "*.xml").Select(Function(f) XElement.Load(f)).ToList()
    End Function

    <Fact>
    Public Sub LinkThenCheckGivesNoError()
        Assert.Equal(TLConstants.HealthVaultResult.NotProvisioned, CheckUserProvisionHealthVault(userID))
        Link()
        Assert.Equal(TLConstants.HealthVaultResult.NoError, CheckUserProvisionHealthVault(userID))
    End Sub

    <Fact>
    Public Sub AfterUnlinkCheckIsNoLongerNoError()
        Link()
        RemoveUserProvisionHealthVault(userID)
        Assert.NotEqual(TLConstants.HealthVaultResult.NoError, CheckUserProvisionHealthVault(userID))
    End Sub

    <Fact>
    Public Sub UploadWritesWeightAndOnlyTheBodyCompositionThatIsNotNull()
        Link()
        ' Weight is in kg with Lbs as display units. Fat mass and water mass are null.
        Assert.True(SaveMeasurementHealthVault(userID, TLConstants.Units.Lbs, Reading(80.5, 3.2, Nothing, 23.47, Nothing, 55.2)))

        Dim items = StoredItems()
        Dim weight = items.Single(Function(i) i.Element("weight") IsNot Nothing).Element("weight")
        Assert.Equal(80.5, XmlConvert.ToDouble(weight.Element("value").Element("kg").Value))
        Assert.Equal("lb", weight.Element("value").Element("display").Attribute("units").Value)
        ' 80.5 kg times about 2.2046 is 177.47, shown as "177.5".
        Assert.Equal("177.5", weight.Element("value").Element("display").Value)
        Assert.Equal(New DateTime(2024, 3, 5, 7, 30, 0), XmlConvert.ToDateTime(weight.Element("when").Value, XmlDateTimeSerializationMode.Unspecified))

        Dim comp = items.Select(Function(i) i.Element("body-composition")).Where(Function(b) b IsNot Nothing).
            ToDictionary(Function(b) b.Element("measurement-name").Element("code").Attribute("value").Value)
        ' The null fat mass and water mass produce no item.
        Assert.Equal({"bone-mass", "fat-percent", "water-percent"}, comp.Keys.OrderBy(Function(k) k).ToArray())
        Assert.Equal(3.2, XmlConvert.ToDouble(comp("bone-mass").Element("value").Element("mass-value").Element("kg").Value))
        ' Percents are stored as fractions to three places: 23.47 gives 0.235 and 55.2 gives
        ' 0.552.
        Assert.Equal(0.235, XmlConvert.ToDouble(comp("fat-percent").Element("value").Element("percent-value").Value))
        Assert.Equal(0.552, XmlConvert.ToDouble(comp("water-percent").Element("value").Element("percent-value").Value))
    End Sub

    <Fact>
    Public Sub UploadOfAReadingWithNoWeightSendsNothing()
        Link()
        Assert.False(SaveMeasurementHealthVault(userID, TLConstants.Units.Kg, Reading(Nothing, 3.2, 10.0, 20.0, 40.0, 55.0)))
        ' The only item has a single "basic" child, so none of the reading's values were stored.
        Assert.Equal({"basic"}, StoredItems().Select(Function(i) i.Elements().Single().Name.LocalName).ToArray())
    End Sub

End Class
