' Links a desktop user to a HealthVault record and uploads weight and body-composition readings to
' it through the Microsoft.Health client library. ProvisionHealthVault runs the interactive
' authorization and stores the person, record and app ids it gets in the module's ghvLast* fields.
' The check, remove and save routines first call GetUserHealthVaultInfo to reload those fields
' from the Users table, then open a client for a specific app id. Each routine creates its own
' HealthClientApplication, disposes it before returning, and reports failures as a
' TLConstants.HealthVaultResult or a Boolean instead of throwing.
Imports Microsoft.Health
Imports Microsoft.Health.ItemTypes

Partial Module TLHealthVault
    Public Const MASTER_APP_ID As String = "00000000-0000-0000-0000-000000000000"
    Public Const SHELL_URL As String = "https://account.healthvault.com/"
    Public Const PLATFORM_URL As String = "https://platform.healthvault.com/platform/"

    ''' <summary>
    ''' App id that the check, remove and save routines try in addition to, or instead of, the
    ''' user's stored ghvLastApp.
    ''' </summary>
    Public ghvAppId As Guid
    ''' <summary>
    ''' ghvLastPerson, ghvLastRecord and ghvLastApp are shared state. ProvisionHealthVault and
    ''' GetUserHealthVaultInfo write them, and the other routines read them right after calling
    ''' GetUserHealthVaultInfo. Calling those two in between changes what later calls see.
    ''' </summary>
    Public ghvLastPerson As Guid
    Public ghvLastRecord As Guid
    Public ghvLastApp As Guid

    ''' <summary>
    ''' Replaces ghvAppId with a new random GUID on every call, so any earlier value is lost.
    ''' </summary>
    Public Sub DefaultHealthVault()
        ghvAppId = Guid.NewGuid()
    End Sub

    Private Function InitHealthVault() As Boolean
        Exit Function
    End Function

    ''' <summary>
    ''' Registers or authorizes a new app instance and captures the first authorized person and
    ''' record. NotProvisioned works as the "no failure yet" marker that the second Try block tests.
    ''' If the user presses OK but no people come back, it is also the final result. NoError is
    ''' returned only when at least one person is found.
    ''' </summary>
    Public Function ProvisionHealthVault() As TLConstants.HealthVaultResult
        Dim newApp As Guid
        Dim healthClientApp As Microsoft.Health.HealthClientApplication = Nothing
        Dim appInfo As ApplicationInfo
        Dim people As IEnumerable(Of PersonInfo) = Nothing
        Dim rtnValue As TLConstants.HealthVaultResult = TLConstants.HealthVaultResult.NotProvisioned
        Dim appConnection As ApplicationConnection
        Dim Button As Integer

        Try
            newApp = Guid.NewGuid
            ' A new GUID is generated for each provisioning attempt, so every call produces a
            ' different app instance id. That id is stored in ghvLastApp on success.
            healthClientApp = HealthClientApplication.Create(newApp, New Guid(MASTER_APP_ID), New Uri(SHELL_URL), New Uri(PLATFORM_URL))

            ' First try to get the application information.  If the application information isn't found
            ' that means we are Not authorized.  In that case, we would authorize.
            appInfo = healthClientApp.GetApplicationInfo()
            ' A Nothing result sends the flow to the application-creation process. A non-Nothing
            ' result sends it to user authorization. Both then wait on the same OK/Cancel prompt.
            If appInfo Is Nothing Then
                ' starts the proccess of registering the application
                healthClientApp.StartApplicationCreationProcess()

                ' The prompt blocks the code until the user has finished authorizing outside the
                ' program. Pressing OK is the only signal that the people list can now be read.
                Button = MsgBox(My.Resources.ResStrings.YouMustNowAuthorize_program & _
                                My.Application.Info.ProductName & _
                                My.Resources.ResStrings.allowprogram_ToAccessYourInformationOnHealthVaultCompletedClickOK, _
                                MsgBoxStyle.OkCancel, _
                                "Link To HealthVault")
            Else
                healthClientApp.StartUserAuthorizationProcess()

                Button = MsgBox(My.Resources.ResStrings.YouMustNowAuthorize_program & _
                                My.Application.Info.ProductName & _
                                My.Resources.ResStrings.allowprogram_ToAccessYourInformationOnHealthVaultCompletedClickOK, _
                                MsgBoxStyle.OkCancel, _
                                "Link To HealthVault")
            End If

            ' Any button other than OK, including closing the box, gives Canceled. No people are
            ' read in that case.
            If Button = MsgBoxResult.Ok Then
                appConnection = healthClientApp.ApplicationConnection
                people = appConnection.GetAuthorizedPeople()
            Else
                rtnValue = TLConstants.HealthVaultResult.Canceled
            End If

        Catch wex As System.Net.WebException    ' no internet
            rtnValue = TLConstants.HealthVaultResult.NoInternet
        Catch ex As Exception
            MsgBox(My.Resources.ResStrings.ErrorIn & "ProvisionHealthVault." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, My.Resources.ResStrings.ErrorString)
            If healthClientApp IsNot Nothing Then
                healthClientApp.Dispose()
                ' Setting the variable to Nothing stops the dispose in the second block from
                ' running a second time on the same client.
                healthClientApp = Nothing
            End If

            rtnValue = TLConstants.HealthVaultResult.UnknownError
        Finally
        End Try

        Try

            ' The second block runs only when the user pressed OK and nothing threw. Every other
            ' result skips it, but the client is disposed in every case.
            If rtnValue = TLConstants.HealthVaultResult.NotProvisioned Then
                If people IsNot Nothing Then
                    ' When the user has authorized more than one person, only the first person in
                    ' the list is stored. The others are ignored.
                    If people.Count > 0 Then
                        ghvLastPerson = people(0).PersonId
                        ' The selected record is cast to HealthRecordAccessor to get its Id. That
                        ' id becomes ghvLastRecord, which later routines use to open a
                        ' HealthRecordAccessor.
                        ghvLastRecord = CType(people(0).SelectedRecord, HealthRecordAccessor).Id
                        ' The freshly generated app id is stored, not ghvAppId, so
                        ' CheckUserProvisionHealthVault will see ghvLastApp <> ghvAppId for this
                        ' user.
                        ghvLastApp = newApp

                        rtnValue = TLConstants.HealthVaultResult.NoError
                    End If
                End If
            End If
            If healthClientApp IsNot Nothing Then healthClientApp.Dispose()

        Catch wex As System.Net.WebException    ' no internet
            rtnValue = TLConstants.HealthVaultResult.NoInternet
        Catch ex As Exception
            If healthClientApp IsNot Nothing Then
                healthClientApp.Dispose()
                healthClientApp = Nothing
            End If

            rtnValue = TLConstants.HealthVaultResult.UnknownError
        Finally
        End Try

        Return rtnValue
    End Function

    ''' <summary>
    ''' Tests whether an app id can still reach the given person and record. It does this by
    ''' searching the record for BasicV2 items. It returns NoError when at least one item is found,
    ''' NotProvisioned when the app is unknown or the service rejects the request, and NoInternet on
    ''' a WebException. Any other case, including an empty result, stays UnknownError.
    ''' </summary>
    Public Function CheckProvisionHealthVault(ByVal thePerson As Guid, ByVal theRecord As Guid, ByVal theApp As Guid) As TLConstants.HealthVaultResult
        Dim healthClientApp As Microsoft.Health.HealthClientApplication = Nothing
        Dim recordAccessor As HealthRecordAccessor
        Dim appInfo As ApplicationInfo
        ' UnknownError is the default. An empty search or a generic exception therefore falls
        ' through to it without being set explicitly.
        Dim rtnValue As TLConstants.HealthVaultResult = TLConstants.HealthVaultResult.UnknownError
        Dim appConnection As ApplicationConnection
        Dim itemResults As HealthRecordItemCollection
        Dim healthRecordSearcher As HealthRecordSearcher

        Try
            healthClientApp = Microsoft.Health.HealthClientApplication.Create(theApp, New Guid(MASTER_APP_ID), New Uri(SHELL_URL), New Uri(PLATFORM_URL))
            appInfo = healthClientApp.GetApplicationInfo()
            If appInfo IsNot Nothing Then
                ' The connection is bound to the person id. The HealthRecordAccessor is then bound
                ' to the record id within that person's authorization.
                appConnection = healthClientApp.CreateAuthorizedConnection(thePerson)

                recordAccessor = New HealthRecordAccessor(appConnection, theRecord)

                healthRecordSearcher = recordAccessor.CreateSearcher()
                healthRecordSearcher.Filters.Add(New HealthRecordFilter(Microsoft.Health.ItemTypes.BasicV2.TypeId))
                ' Only one filter is added, so GetMatchingItems returns a single result group.
                ' Index 0 picks that group.
                itemResults = healthRecordSearcher.GetMatchingItems()(0)

                ' Count > 0 serves as the proof that this app can read the record. If the record
                ' holds no BasicV2 item, the method reports UnknownError even when access works.
                If itemResults.Count > 0 Then
                    rtnValue = TLConstants.HealthVaultResult.NoError
                End If
            Else
                rtnValue = TLConstants.HealthVaultResult.NotProvisioned
            End If

            healthClientApp.Dispose()

        Catch wex As System.Net.WebException
            If healthClientApp IsNot Nothing Then healthClientApp.Dispose()
            rtnValue = TLConstants.HealthVaultResult.NoInternet
        Catch nhx As Microsoft.Health.HealthServiceException
            If healthClientApp IsNot Nothing Then healthClientApp.Dispose()
            rtnValue = TLConstants.HealthVaultResult.NotProvisioned
        Catch ex As Exception
            ' Only this branch shows a message to the user. The WebException and service-exception
            ' branches return silently.
            MsgBox(My.Resources.ResStrings.ErrorIn & "CheckProvisionHealthVault." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, My.Resources.ResStrings.ErrorString)
            If healthClientApp IsNot Nothing Then
                healthClientApp.Dispose()
                healthClientApp = Nothing
            End If
        Finally
        End Try

        Return rtnValue
    End Function

    ''' <summary>
    ''' Reloads the user's stored ids, then checks access with up to two app ids. Example: stored
    ''' app A differs from ghvAppId B. A is tried first, and B is tried only if A does not return
    ''' NoError. If A equals B, a single check with B runs. If the user has no stored ids, the
    ''' result is NotProvisioned.
    ''' </summary>
    Public Function CheckUserProvisionHealthVault(ByVal theUserID As Long) As TLConstants.HealthVaultResult
        ' first get the user from database
        Dim rtnValue As TLConstants.HealthVaultResult = TLConstants.HealthVaultResult.NotProvisioned

        Try

            If GetUserHealthVaultInfo(theUserID) = True Then
                ' if Person.HealthVaultAppId <> Main appID
                ' then try the user's guid, if fails, try the main guid
                If ghvLastApp <> ghvAppId Then
                    ' This block is skipped when ghvLastApp equals ghvAppId. rtnValue then still
                    ' holds NotProvisioned, which forces the check on the next lines to run with
                    ' ghvAppId.
                    rtnValue = CheckProvisionHealthVault(ghvLastPerson, ghvLastRecord, ghvLastApp)
                End If
                ' The fallback also runs after NoInternet or UnknownError from the first check,
                ' not only after NotProvisioned.
                If rtnValue <> TLConstants.HealthVaultResult.NoError Then
                    rtnValue = CheckProvisionHealthVault(ghvLastPerson, ghvLastRecord, ghvAppId)
                End If
            End If
        Catch ex As Exception
            MsgBox(My.Resources.ResStrings.ErrorIn & "CheckUserProvisionHealthVault." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, My.Resources.ResStrings.ErrorString)
            rtnValue = TLConstants.HealthVaultResult.UnknownError
        Finally
        End Try

        Return rtnValue
    End Function

    ''' <summary>
    ''' Revokes the program's authorization on the user's stored record. It picks ghvAppId when a
    ''' check with it succeeds, and otherwise uses the stored ghvLastApp. Nothing in the method sets
    ''' NoError, so a successful removal returns NotProvisioned. Callers cannot tell success apart
    ''' from having no stored ids by this value alone.
    ''' </summary>
    Public Function RemoveUserProvisionHealthVault(ByVal theUserID As Long) As TLConstants.HealthVaultResult
        Dim healthClientApp As Microsoft.Health.HealthClientApplication = Nothing
        Dim recordAccessor As HealthRecordAccessor
        Dim appInfo As ApplicationInfo
        Dim rtnValue As TLConstants.HealthVaultResult = TLConstants.HealthVaultResult.NotProvisioned
        Dim appConnection As ApplicationConnection

        Try

            If GetUserHealthVaultInfo(theUserID) = True Then
                ' This check opens and disposes its own client and may show its own error box. Any
                ' result other than NoError, including UnknownError, selects ghvLastApp below.
                If CheckProvisionHealthVault(ghvLastPerson, ghvLastRecord, ghvAppId) = TLConstants.HealthVaultResult.NoError Then
                    healthClientApp = Microsoft.Health.HealthClientApplication.Create(ghvAppId, New Guid(MASTER_APP_ID), New Uri(SHELL_URL), New Uri(PLATFORM_URL))
                Else
                    healthClientApp = Microsoft.Health.HealthClientApplication.Create(ghvLastApp, New Guid(MASTER_APP_ID), New Uri(SHELL_URL), New Uri(PLATFORM_URL))
                End If

                appInfo = healthClientApp.GetApplicationInfo()
                If appInfo IsNot Nothing Then
                    appConnection = healthClientApp.CreateAuthorizedConnection(ghvLastPerson)
                    recordAccessor = New HealthRecordAccessor(appConnection, ghvLastRecord)
                    ' Removal only happens when the chosen app id is known to the service.
                    ' Otherwise the client is disposed and nothing is revoked.
                    recordAccessor.RemoveApplicationAuthorization()
                End If

                healthClientApp.Dispose()
            End If

        Catch wex As System.Net.WebException
            If healthClientApp IsNot Nothing Then healthClientApp.Dispose()
            rtnValue = TLConstants.HealthVaultResult.NoInternet
        Catch nhx As Microsoft.Health.HealthServiceException
            If healthClientApp IsNot Nothing Then healthClientApp.Dispose()
        Catch ex As Exception
            MsgBox(My.Resources.ResStrings.ErrorIn & "RemoveUserProvisionHealthVault." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, My.Resources.ResStrings.ErrorString)
            If healthClientApp IsNot Nothing Then
                healthClientApp.Dispose()
                healthClientApp = Nothing
            End If

            rtnValue = TLConstants.HealthVaultResult.UnknownError
        Finally

        End Try

        Return rtnValue
    End Function

    ''' <summary>
    ''' Uploads the current measurement row as one Weight item and up to four BodyComposition items.
    ''' Weights go out in kilograms, with a display value in the user's units. It returns True only
    ''' when every item call has finished. Any exception leaves the result False, although NewItem
    ''' calls made before the failure have already been issued.
    ''' </summary>
    Public Function SaveMeasurementHealthVault(ByVal theUserID As Long, ByVal theUnits As TLConstants.Units, ByVal measBindingSource As BindingSource) As Boolean
        Dim healthClientApp As Microsoft.Health.HealthClientApplication = Nothing
        Dim recordAccessor As HealthRecordAccessor = Nothing
        Dim itemResults As HealthRecordItemCollection = Nothing
        Dim rtnBool As Boolean = False
        Dim measDate As DateTime
        Dim fieldName As String
        Dim myStringHV As String
        Dim myString As String
        Dim myUnits As String
        Dim appInfo As ApplicationInfo
        Dim appConnection As ApplicationConnection
        Dim healthRecordSearcher As HealthRecordSearcher
        Dim myCodable As CodableValue
        Dim myDisplayValue As DisplayValue
        Dim vocab As Vocabulary
        Dim vocabItem As VocabularyItem
        Dim myBodyCompositionValue As BodyCompositionValue
        Dim myApproximateDateTime As ApproximateDateTime
        Dim myBodyComposition As BodyComposition

        Try
            ' A null weight or a weight of 0 or less skips the whole upload silently and returns
            ' False. The optional body-composition fields are never examined in that case.
            If Not IsDBNull(measBindingSource.Current("Weight")) Then
                If measBindingSource.Current("Weight") > 0 Then

                    measDate = measBindingSource.Current("MeasDateTime")

                    If GetUserHealthVaultInfo(theUserID) = True Then
                        healthClientApp = Nothing
                        ' The user's stored app id is tried first, but only when it differs from
                        ' ghvAppId. If it fails, the variables are reset to Nothing so that the
                        ' block at the check on healthClientApp Is Nothing falls back to ghvAppId.
                        If ghvAppId <> ghvLastApp Then
                            Try
                                healthClientApp = Microsoft.Health.HealthClientApplication.Create(ghvLastApp, New Guid(MASTER_APP_ID), New Uri(SHELL_URL), New Uri(PLATFORM_URL))
                                appInfo = healthClientApp.GetApplicationInfo()
                                If appInfo IsNot Nothing Then
                                    appConnection = healthClientApp.CreateAuthorizedConnection(ghvLastPerson)

                                    recordAccessor = New HealthRecordAccessor(appConnection, ghvLastRecord)
                                    healthRecordSearcher = recordAccessor.CreateSearcher()
                                    healthRecordSearcher.Filters.Add(New HealthRecordFilter(Microsoft.Health.ItemTypes.BasicV2.TypeId))
                                    itemResults = healthRecordSearcher.GetMatchingItems()(0)
                                Else
                                    healthClientApp.Dispose()
                                    healthClientApp = Nothing
                                    itemResults = Nothing
                                    healthRecordSearcher = Nothing
                                    recordAccessor = Nothing
                                    appConnection = Nothing

                                End If

                            Catch wex As System.Net.WebException    ' No internet
                                ' A WebException is rethrown so the outer handler shows the
                                ' internet message. Every other error is swallowed here and only
                                ' triggers the fallback.
                                Throw wex
                            Catch ex As Exception
                                If healthClientApp IsNot Nothing Then
                                    healthClientApp.Dispose()
                                    healthClientApp = Nothing
                                End If
                                itemResults = Nothing
                                healthRecordSearcher = Nothing
                                recordAccessor = Nothing
                                appConnection = Nothing
                            End Try
                        End If

                        ' The client is Nothing both when the stored app was skipped and when it
                        ' failed. If the stored app connected and searched successfully, this
                        ' fallback does not run, even when the search found no items.
                        If healthClientApp Is Nothing Then
                            healthClientApp = Microsoft.Health.HealthClientApplication.Create(ghvAppId, New Guid(MASTER_APP_ID), New Uri(SHELL_URL), New Uri(PLATFORM_URL))
                            appInfo = healthClientApp.GetApplicationInfo()
                            If appInfo IsNot Nothing Then
                                appConnection = healthClientApp.CreateAuthorizedConnection(ghvLastPerson)

                                recordAccessor = New HealthRecordAccessor(appConnection, ghvLastRecord)
                                healthRecordSearcher = recordAccessor.CreateSearcher()
                                healthRecordSearcher.Filters.Add(New HealthRecordFilter(Microsoft.Health.ItemTypes.BasicV2.TypeId))
                                itemResults = healthRecordSearcher.GetMatchingItems()(0)
                            End If

                        End If


                        ' itemResults stays Nothing only when neither app id produced a search.
                        ' That case gets the "no longer linked" message. A search that ran but
                        ' found zero items returns False with no message.
                        If itemResults IsNot Nothing Then
                            If itemResults.Count > 0 Then

                                fieldName = "Weight"
                                ' myStringHV is always formatted in kilograms because it becomes
                                ' the stored WeightValue. myString is formatted in the user's
                                ' units and is used only for display.
                                myStringHV = TLMain.WeightString(measBindingSource.Current(fieldName), _
                                                                 TLConstants.Units.Kg, _
                                                                 TLMain.gMeasurementFieldInfo(fieldName).FormatString)

                                If theUnits = TLConstants.Units.Kg Then
                                    myUnits = "kg"
                                    myString = TLMain.WeightString(measBindingSource.Current(fieldName), _
                                        TLConstants.Units.Kg, _
                                        TLMain.gMeasurementFieldInfo(fieldName).FormatString)
                                Else
                                    myUnits = "lb"
                                    myString = TLMain.WeightString(measBindingSource.Current(fieldName), _
                                        TLConstants.Units.Lbs, _
                                        TLMain.gMeasurementFieldInfo(fieldName).FormatString)
                                End If
                                ' myUnits is set only in the Weight branch. Every later mass item
                                ' reuses it, so all items in one upload carry the same display
                                ' unit.
                                myDisplayValue = New DisplayValue(myString, myUnits)

                                Dim myWeight As Weight = New Weight
                                Dim myWeightValue As WeightValue = New WeightValue(myStringHV, myDisplayValue)
                                myWeight.Value = myWeightValue
                                myWeight.When = New HealthServiceDateTime(measDate)
                                ' The Weight item is sent before the vocabulary is fetched or any
                                ' optional field is read. A failure after this point still leaves
                                ' the Weight uploaded.
                                recordAccessor.NewItem(myWeight)

                                ' get the VocabularyItem "bone-mass"
                                vocab = healthClientApp.ApplicationConnection.GetVocabulary("body-composition-measurement-names")

                                ' Each optional field is skipped when it is DBNull. The vocabulary
                                ' key chooses the BodyComposition measurement name, and its
                                ' CodableValue copies the item's text, code, vocabulary name,
                                ' family and version.
                                If Not IsDBNull(measBindingSource.Current("BoneMass")) Then
                                    fieldName = "BoneMass"
                                    vocabItem = vocab.Item("bone-mass")
                                    myCodable = New CodableValue(vocabItem.DisplayText, vocabItem.Value, vocabItem.VocabularyName, vocabItem.Family, vocabItem.Version)

                                    ' Mass items follow the Weight pattern: kilogram text for the
                                    ' stored value, and the user's units for the display.
                                    myStringHV = TLMain.WeightString(measBindingSource.Current(fieldName), TLConstants.Units.Kg, _
                                                                     TLMain.gMeasurementFieldInfo(fieldName).FormatString)
                                    If theUnits = TLConstants.Units.Kg Then
                                        myString = TLMain.WeightString(measBindingSource.Current(fieldName), TLConstants.Units.Kg, _
                                                                       TLMain.gMeasurementFieldInfo(fieldName).FormatString)
                                    Else
                                        myString = TLMain.WeightString(measBindingSource.Current(fieldName), TLConstants.Units.Lbs, _
                                                                       TLMain.gMeasurementFieldInfo(fieldName).FormatString)
                                    End If
                                    myDisplayValue = New DisplayValue(myString, myUnits)
                                    myWeightValue = New WeightValue(myStringHV, myDisplayValue)

                                    myBodyCompositionValue = New BodyCompositionValue
                                    myBodyCompositionValue.MassValue = myWeightValue

                                    myApproximateDateTime = New ApproximateDateTime(measDate)

                                    ' The BodyComposition date is an ApproximateDateTime built
                                    ' from the same measDate as the Weight item, so all items from
                                    ' one row share a timestamp.
                                    myBodyComposition = New BodyComposition(myApproximateDateTime, myCodable, myBodyCompositionValue)

                                    recordAccessor.NewItem(myBodyComposition)
                                End If


                                ' get the VocabularyItem "fat-mass"
                                If Not IsDBNull(measBindingSource.Current("FatMass")) Then
                                    fieldName = "FatMass"
                                    vocabItem = vocab.Item("fat-mass")
                                    myCodable = New CodableValue(vocabItem.DisplayText, vocabItem.Value, vocabItem.VocabularyName, vocabItem.Family, vocabItem.Version)

                                    myStringHV = TLMain.WeightString(measBindingSource.Current(fieldName), TLConstants.Units.Kg, _
                                                                     TLMain.gMeasurementFieldInfo(fieldName).FormatString)
                                    If theUnits = TLConstants.Units.Kg Then
                                        myString = TLMain.WeightString(measBindingSource.Current(fieldName), TLConstants.Units.Kg, _
                                                                       TLMain.gMeasurementFieldInfo(fieldName).FormatString)
                                    Else
                                        myString = TLMain.WeightString(measBindingSource.Current(fieldName), TLConstants.Units.Lbs, _
                                                                       TLMain.gMeasurementFieldInfo(fieldName).FormatString)
                                    End If
                                    myDisplayValue = New DisplayValue(myString, myUnits)
                                    myWeightValue = New WeightValue(myStringHV, myDisplayValue)

                                    myBodyCompositionValue = New BodyCompositionValue
                                    myBodyCompositionValue.MassValue = myWeightValue

                                    myApproximateDateTime = New ApproximateDateTime(measDate)

                                    myBodyComposition = New BodyComposition(myApproximateDateTime, myCodable, myBodyCompositionValue)

                                    recordAccessor.NewItem(myBodyComposition)
                                End If

                                ' get the VocabularyItem "fat-percent"
                                If Not IsDBNull(measBindingSource.Current("BodyFatPercent")) Then
                                    fieldName = "BodyFatPercent"
                                    vocabItem = vocab.Item("fat-percent")

                                    myCodable = New CodableValue(vocabItem.DisplayText, vocabItem.Value, vocabItem.VocabularyName, vocabItem.Family, vocabItem.Version)

                                    myBodyCompositionValue = New BodyCompositionValue
                                    ' The stored percent is converted to a fraction and rounded to
                                    ' three places. Example: 23.46 becomes 0.2346, which rounds to
                                    ' 0.235. No DisplayValue or unit is attached.
                                    myBodyCompositionValue.PercentValue = Math.Round(measBindingSource.Current(fieldName) / 100, 3)

                                    myBodyComposition = New BodyComposition(New ApproximateDateTime(measDate), myCodable, myBodyCompositionValue)

                                    recordAccessor.NewItem(myBodyComposition)
                                End If

                                ' get the VocabularyItem "water-mass"
                                If Not IsDBNull(measBindingSource.Current("BodyWaterMass")) Then
                                    fieldName = "BodyWaterMass"
                                    vocabItem = vocab.Item("water-mass")
                                    myCodable = New CodableValue(vocabItem.DisplayText, vocabItem.Value, vocabItem.VocabularyName, vocabItem.Family, vocabItem.Version)

                                    myStringHV = TLMain.WeightString(measBindingSource.Current(fieldName), TLConstants.Units.Kg, _
                                                                     TLMain.gMeasurementFieldInfo(fieldName).FormatString)
                                    If theUnits = TLConstants.Units.Kg Then
                                        myString = TLMain.WeightString(measBindingSource.Current(fieldName), TLConstants.Units.Kg, _
                                                                       TLMain.gMeasurementFieldInfo(fieldName).FormatString)
                                    Else
                                        myString = TLMain.WeightString(measBindingSource.Current(fieldName), TLConstants.Units.Lbs, _
                                                                       TLMain.gMeasurementFieldInfo(fieldName).FormatString)
                                    End If
                                    myDisplayValue = New DisplayValue(myString, myUnits)
                                    myWeightValue = New WeightValue(myStringHV, myDisplayValue)

                                    myBodyCompositionValue = New BodyCompositionValue
                                    myBodyCompositionValue.MassValue = myWeightValue

                                    myApproximateDateTime = New ApproximateDateTime(measDate)

                                    myBodyComposition = New BodyComposition(myApproximateDateTime, myCodable, myBodyCompositionValue)

                                    recordAccessor.NewItem(myBodyComposition)
                                End If

                                ' get the VocabularyItem "water-percent"
                                If Not IsDBNull(measBindingSource.Current("BodyWaterPercent")) Then
                                    fieldName = "BodyWaterPercent"
                                    vocabItem = vocab.Item("water-percent")
                                    myCodable = New CodableValue(vocabItem.DisplayText, vocabItem.Value, vocabItem.VocabularyName, vocabItem.Family, vocabItem.Version)

                                    myBodyCompositionValue = New BodyCompositionValue
                                    myBodyCompositionValue.PercentValue = Math.Round(measBindingSource.Current(fieldName) / 100, 3)

                                    myBodyComposition = New BodyComposition(New ApproximateDateTime(measDate), myCodable, myBodyCompositionValue)

                                    recordAccessor.NewItem(myBodyComposition)
                                End If

                                ' This line is reached only after every present field has gone
                                ' through NewItem without an exception.
                                rtnBool = True
                            End If

                        Else
                            ' This branch runs when the user's ids were found but no app id could
                            ' open and search the record.
                            MsgBox(My.Resources.ResStrings.CouldNotUploadThe_measurement & _
                                    LCase(TLMain.MEASUREMENT_CALLED) & _
                                    My.Resources.ResStrings.upload_ToHealthVaultThe_user & _
                                    LCase(TLMain.USER_CALLED) & _
                                    My.Resources.ResStrings.user_IsNoLongerLinkedDisableAndThenReEnableIn_profile & _
                                    TLMain.PROFILE_CALLED & _
                                    My.Resources.ResStrings.enabe_ToLink, MsgBoxStyle.Exclamation, My.Resources.ResStrings.UploadFailed)
                        End If

                        ' Disposal here covers the normal path. The handlers below dispose on errors.
                        If healthClientApp IsNot Nothing Then
                            healthClientApp.Dispose()
                        End If
                    End If
                End If
            End If


        Catch wex As System.Net.WebException    ' No internet
            ' WebException covers a failed connection, including one rethrown from the inner
            ' stored-app attempt.
            If healthClientApp IsNot Nothing Then healthClientApp.Dispose()
            MsgBox(My.Resources.ResStrings.CouldNotUploadThe_measurement & _
                    LCase(TLMain.MEASUREMENT_CALLED) & _
                    My.Resources.ResStrings.ToHealthVaultMakeSureYourInternetConnectionIsWorkingCorrectly, MsgBoxStyle.Exclamation, My.Resources.ResStrings.UploadFailed)
        Catch nhx As Microsoft.Health.HealthServiceException
            ' A service error during upload is reported as the user no longer being linked. The
            ' message tells the user to disable and re-enable the link in the profile.
            If healthClientApp IsNot Nothing Then healthClientApp.Dispose()
            MsgBox(My.Resources.ResStrings.CouldNotUploadThe_measurement & _
                    LCase(TLMain.MEASUREMENT_CALLED) & _
                    My.Resources.ResStrings.upload_ToHealthVaultThe_user & _
                    LCase(TLMain.USER_CALLED) & _
                    My.Resources.ResStrings.user_IsNoLongerLinkedDisableAndThenReEnableIn_profile & _
                    TLMain.PROFILE_CALLED & _
                    My.Resources.ResStrings.enabe_ToLink, MsgBoxStyle.Exclamation, My.Resources.ResStrings.UploadFailed)
        Catch ex As Exception
            ' Any other failure, such as a missing vocabulary key or a bad value from the binding
            ' source, ends up here with rtnBool still False.
            MsgBox(My.Resources.ResStrings.ErrorIn & "SaveMeasurementHealthVault." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, My.Resources.ResStrings.ErrorString)
            If healthClientApp IsNot Nothing Then
                healthClientApp.Dispose()
                healthClientApp = Nothing
            End If
        Finally
        End Try

        Return rtnBool
    End Function

    ''' <summary>
    ''' Reads the user's stored person, record and app ids (Users columns HVPersonID, HVRecordID,
    ''' HVAppID) into ghvLastPerson, ghvLastRecord and ghvLastApp. False when the user has none.
    ''' </summary>
    Public Function GetUserHealthVaultInfo(ByVal theUserID As Long) As Boolean
        ' The Using blocks close the reader and the connection even on the early Return False
        ' paths.
        Using conn = TLDatabase.NewConnection(TLDatabase.gdDatabaseFilename)
            conn.Open()
            Dim cmd = TLDatabase.NewCommand("SELECT HVPersonID, HVRecordID, HVAppID FROM Users WHERE UserID=@id", conn)
            cmd.Parameters.AddWithValue("@id", theUserID)
            Using reader = cmd.ExecuteReader()
                ' No matching user row returns False and leaves the ghvLast* fields holding
                ' whatever the previous call stored.
                If Not reader.Read() Then Return False
                ' All three ids must be present. A user with one or two ids stored is treated the
                ' same as an unlinked user, and the fields are not touched.
                If IsDBNull(reader("HVPersonID")) OrElse IsDBNull(reader("HVRecordID")) OrElse IsDBNull(reader("HVAppID")) Then Return False
                ' Each column is converted through its string form. A value that is not in GUID
                ' format throws out of this function into the caller's handler.
                ghvLastPerson = New Guid(reader("HVPersonID").ToString)
                ghvLastRecord = New Guid(reader("HVRecordID").ToString)
                ghvLastApp = New Guid(reader("HVAppID").ToString)
            End Using
        End Using
        Return True
    End Function

End Module
