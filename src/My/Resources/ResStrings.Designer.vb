Option Strict On
Option Explicit On


Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Class ResStrings

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        ' A class, not a module, so that names such as Field or First are not promoted into files
        ' that import My.Resources.
        Private Sub New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("HealthyEdgeLite.ResStrings", GetType(ResStrings).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  Looks up a localized string similar to  for .
        '''</summary>
        Friend Shared ReadOnly Property _For_String() As String
            Get
                Return ResourceManager.GetString("_For_String", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to  of .
        '''</summary>
        Friend Shared ReadOnly Property _Of_String() As String
            Get
                Return ResourceManager.GetString("_Of_String", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to  to access your information on HealthVault. When you have completed this, click OK..
        '''</summary>
        Friend Shared ReadOnly Property allowprogram_ToAccessYourInformationOnHealthVaultCompletedClickOK() As String
            Get
                Return ResourceManager.GetString("allowprogram_ToAccessYourInformationOnHealthVaultCompletedClickOK", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to  blank for .
        '''</summary>
        Friend Shared ReadOnly Property BlankFor() As String
            Get
                Return ResourceManager.GetString("BlankFor", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Changes Not Saved.
        '''</summary>
        Friend Shared ReadOnly Property ChangesNotSaved() As String
            Get
                Return ResourceManager.GetString("ChangesNotSaved", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Classes added: .
        '''</summary>
        Friend Shared ReadOnly Property ClassesAdded() As String
            Get
                Return ResourceManager.GetString("ClassesAdded", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Could not upload the .
        '''</summary>
        Friend Shared ReadOnly Property CouldNotUploadThe_measurement() As String
            Get
                Return ResourceManager.GetString("CouldNotUploadThe_measurement", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Counting users....
        '''</summary>
        Friend Shared ReadOnly Property CountingUsers() As String
            Get
                Return ResourceManager.GetString("CountingUsers", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to  to link it again..
        '''</summary>
        Friend Shared ReadOnly Property enabe_ToLink() As String
            Get
                Return ResourceManager.GetString("enabe_ToLink", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to : error decoding .
        '''</summary>
        Friend Shared ReadOnly Property ErrorDecoding() As String
            Get
                Return ResourceManager.GetString("ErrorDecoding", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to : error decoding field .
        '''</summary>
        Friend Shared ReadOnly Property ErrorDecodingField() As String
            Get
                Return ResourceManager.GetString("ErrorDecodingField", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Error finding class..
        '''</summary>
        Friend Shared ReadOnly Property ErrorFindingClass() As String
            Get
                Return ResourceManager.GetString("ErrorFindingClass", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Error getting first measurement..
        '''</summary>
        Friend Shared ReadOnly Property ErrorGettingFirstMeasurement() As String
            Get
                Return ResourceManager.GetString("ErrorGettingFirstMeasurement", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Error in .
        '''</summary>
        Friend Shared ReadOnly Property ErrorIn() As String
            Get
                Return ResourceManager.GetString("ErrorIn", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Error in ".
        '''</summary>
        Friend Shared ReadOnly Property ErrorIn_() As String
            Get
                Return ResourceManager.GetString("ErrorIn_", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Error in updating class..
        '''</summary>
        Friend Shared ReadOnly Property ErrorInUpdatingClass() As String
            Get
                Return ResourceManager.GetString("ErrorInUpdatingClass", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Error in updating measurement..
        '''</summary>
        Friend Shared ReadOnly Property ErrorInUpdatingMeasurement() As String
            Get
                Return ResourceManager.GetString("ErrorInUpdatingMeasurement", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Error.
        '''</summary>
        Friend Shared ReadOnly Property ErrorString() As String
            Get
                Return ResourceManager.GetString("ErrorString", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to : field .
        '''</summary>
        Friend Shared ReadOnly Property Field() As String
            Get
                Return ResourceManager.GetString("Field", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to First: .
        '''</summary>
        Friend Shared ReadOnly Property First() As String
            Get
                Return ResourceManager.GetString("First", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Import file: .
        '''</summary>
        Friend Shared ReadOnly Property ImportFile() As String
            Get
                Return ResourceManager.GetString("ImportFile", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Importing user .
        '''</summary>
        Friend Shared ReadOnly Property ImportingUser() As String
            Get
                Return ResourceManager.GetString("ImportingUser", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Import Log.
        '''</summary>
        Friend Shared ReadOnly Property ImportLog() As String
            Get
                Return ResourceManager.GetString("ImportLog", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Import user errors (.
        '''</summary>
        Friend Shared ReadOnly Property ImportUserErrors() As String
            Get
                Return ResourceManager.GetString("ImportUserErrors", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Import user warnings (.
        '''</summary>
        Friend Shared ReadOnly Property ImportUserWarnings() As String
            Get
                Return ResourceManager.GetString("ImportUserWarnings", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Import was canceled. Master file was not changed..
        '''</summary>
        Friend Shared ReadOnly Property ImportWasCanceledMasterFileWasNotChanged() As String
            Get
                Return ResourceManager.GetString("ImportWasCanceledMasterFileWasNotChanged", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Last: .
        '''</summary>
        Friend Shared ReadOnly Property Last() As String
            Get
                Return ResourceManager.GetString("Last", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Master backup file: .
        '''</summary>
        Friend Shared ReadOnly Property MasterBackupFile() As String
            Get
                Return ResourceManager.GetString("MasterBackupFile", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Master file: .
        '''</summary>
        Friend Shared ReadOnly Property MasterFile() As String
            Get
                Return ResourceManager.GetString("MasterFile", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to , measurement .
        '''</summary>
        Friend Shared ReadOnly Property Measurement() As String
            Get
                Return ResourceManager.GetString("Measurement", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Measurements added: .
        '''</summary>
        Friend Shared ReadOnly Property MeasurementsAdded() As String
            Get
                Return ResourceManager.GetString("MeasurementsAdded", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Measurements processed: .
        '''</summary>
        Friend Shared ReadOnly Property MeasurementsProcessed() As String
            Get
                Return ResourceManager.GetString("MeasurementsProcessed", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Missing .
        '''</summary>
        Friend Shared ReadOnly Property Missing() As String
            Get
                Return ResourceManager.GetString("Missing", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Name, gender or birthday did not match for .
        '''</summary>
        Friend Shared ReadOnly Property NameGenderOrBirthdayDidNotMatchFor() As String
            Get
                Return ResourceManager.GetString("NameGenderOrBirthdayDidNotMatchFor", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to No data.
        '''</summary>
        Friend Shared ReadOnly Property NoData() As String
            Get
                Return ResourceManager.GetString("NoData", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to No data in ".
        '''</summary>
        Friend Shared ReadOnly Property NoDataIn() As String
            Get
                Return ResourceManager.GetString("NoDataIn", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to &lt;none&gt;.
        '''</summary>
        Friend Shared ReadOnly Property None() As String
            Get
                Return ResourceManager.GetString("None", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to &lt;not found&gt;.
        '''</summary>
        Friend Shared ReadOnly Property NotFound() As String
            Get
                Return ResourceManager.GetString("NotFound", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to no weight.
        '''</summary>
        Friend Shared ReadOnly Property NoWeight() As String
            Get
                Return ResourceManager.GetString("NoWeight", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to  or name.
        '''</summary>
        Friend Shared ReadOnly Property OrName() As String
            Get
                Return ResourceManager.GetString("OrName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Processing user .
        '''</summary>
        Friend Shared ReadOnly Property ProcessingUser() As String
            Get
                Return ResourceManager.GetString("ProcessingUser", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Processing user 1 of .
        '''</summary>
        Friend Shared ReadOnly Property ProcessingUser1Of() As String
            Get
                Return ResourceManager.GetString("ProcessingUser1Of", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Program errors: .
        '''</summary>
        Friend Shared ReadOnly Property ProgramErrors() As String
            Get
                Return ResourceManager.GetString("ProgramErrors", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Program errors (.
        '''</summary>
        Friend Shared ReadOnly Property ProgramErrors_() As String
            Get
                Return ResourceManager.GetString("ProgramErrors_", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Row .
        '''</summary>
        Friend Shared ReadOnly Property Row() As String
            Get
                Return ResourceManager.GetString("Row", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Someone else has modified this .
        '''</summary>
        Friend Shared ReadOnly Property SomeoneElseHasModifiedThis() As String
            Get
                Return ResourceManager.GetString("SomeoneElseHasModifiedThis", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to  to HealthVault. Make sure your Internet connection is working correctly..
        '''</summary>
        Friend Shared ReadOnly Property ToHealthVaultMakeSureYourInternetConnectionIsWorkingCorrectly() As String
            Get
                Return ResourceManager.GetString("ToHealthVaultMakeSureYourInternetConnectionIsWorkingCorrectly", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Unable to add new user .
        '''</summary>
        Friend Shared ReadOnly Property UnableToAddNewUser() As String
            Get
                Return ResourceManager.GetString("UnableToAddNewUser", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Unable to create class .
        '''</summary>
        Friend Shared ReadOnly Property UnableToCreateClass() As String
            Get
                Return ResourceManager.GetString("UnableToCreateClass", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Unable to create measurement, user ID .
        '''</summary>
        Friend Shared ReadOnly Property UnableToCreateMeasurementUserID() As String
            Get
                Return ResourceManager.GetString("UnableToCreateMeasurementUserID", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Unable to create user for .
        '''</summary>
        Friend Shared ReadOnly Property UnableToCreateUserFor() As String
            Get
                Return ResourceManager.GetString("UnableToCreateUserFor", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to  to HealthVault. The .
        '''</summary>
        Friend Shared ReadOnly Property upload_ToHealthVaultThe_user() As String
            Get
                Return ResourceManager.GetString("upload_ToHealthVaultThe_user", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Upload Failed.
        '''</summary>
        Friend Shared ReadOnly Property UploadFailed() As String
            Get
                Return ResourceManager.GetString("UploadFailed", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to  is no longer linked. Disable and then re-enable HealthVault in the .
        '''</summary>
        Friend Shared ReadOnly Property user_IsNoLongerLinkedDisableAndThenReEnableIn_profile() As String
            Get
                Return ResourceManager.GetString("user_IsNoLongerLinkedDisableAndThenReEnableIn_profile", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to User errors: .
        '''</summary>
        Friend Shared ReadOnly Property UserErrors() As String
            Get
                Return ResourceManager.GetString("UserErrors", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to . User not checked (last name, first name): .
        '''</summary>
        Friend Shared ReadOnly Property UserNotCheckedLastNameFirstName() As String
            Get
                Return ResourceManager.GetString("UserNotCheckedLastNameFirstName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to . User not updated (last name, first name): .
        '''</summary>
        Friend Shared ReadOnly Property UserNotUpdatedLastNameFirstName() As String
            Get
                Return ResourceManager.GetString("UserNotUpdatedLastNameFirstName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Users added: .
        '''</summary>
        Friend Shared ReadOnly Property UsersAdded() As String
            Get
                Return ResourceManager.GetString("UsersAdded", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Users processed: .
        '''</summary>
        Friend Shared ReadOnly Property UsersProcessed() As String
            Get
                Return ResourceManager.GetString("UsersProcessed", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to User warnings: .
        '''</summary>
        Friend Shared ReadOnly Property UserWarnings() As String
            Get
                Return ResourceManager.GetString("UserWarnings", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to WARNING: Program error occurred. Master file was not changed..
        '''</summary>
        Friend Shared ReadOnly Property WARNINGProgramErrorOccurredMasterFileWasNotChanged() As String
            Get
                Return ResourceManager.GetString("WARNINGProgramErrorOccurredMasterFileWasNotChanged", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to  while you were editing it..
        '''</summary>
        Friend Shared ReadOnly Property WhileYouWereEditingIt() As String
            Get
                Return ResourceManager.GetString("WhileYouWereEditingIt", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Working file: .
        '''</summary>
        Friend Shared ReadOnly Property WorkingFile() As String
            Get
                Return ResourceManager.GetString("WorkingFile", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to You must now authorize .
        '''</summary>
        Friend Shared ReadOnly Property YouMustNowAuthorize_program() As String
            Get
                Return ResourceManager.GetString("YouMustNowAuthorize_program", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
