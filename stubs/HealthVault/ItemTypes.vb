' Stands in for Microsoft.Health.ItemTypes: the record items TLHealthVault reads and writes, each stored as XML.

Namespace Microsoft.Health.ItemTypes

    ''' <summary>The record's basic item, written when a record is first authorized.</summary>
    Public Class BasicV2
        Inherits HealthRecordItem
        Public Shared ReadOnly TypeId As New Guid("faa76885-623c-44e5-83c3-2a4ba99759ac")
        Private ReadOnly owner As String

        ''' <summary>
        ''' Friend and taking the owner's name, so code outside this assembly cannot make a BasicV2,
        ''' unlike the public SDK class, which has a public parameterless constructor.
        ''' </summary>
        Friend Sub New(ByVal name As String)
            owner = name
        End Sub
        Friend Overrides ReadOnly Property ItemTypeId As Guid
            Get
                Return TypeId
            End Get
        End Property
        Friend Overrides Function ToXml() As XElement
            Return New XElement("basic", New XElement("name", owner))
        End Function
    End Class

    Public Class HealthServiceDateTime
        Friend ReadOnly Value As DateTime
        Public Sub New(ByVal dateTime As DateTime)
            Value = dateTime
        End Sub
    End Class

    Public Class ApproximateDateTime
        Friend ReadOnly Value As DateTime
        Public Sub New(ByVal dateTime As DateTime)
            Value = dateTime
        End Sub
    End Class

    ''' <summary>A value as shown to the user, in the user's units.</summary>
    Public Class DisplayValue
        Friend ReadOnly Text As String
        Friend ReadOnly Units As String
        Public Sub New(ByVal text As String, ByVal units As String)
            Me.Text = text
            Me.Units = units
        End Sub
    End Class

    ''' <summary>A mass stored in kilograms, with how it was shown.</summary>
    Public Class WeightValue
        Friend ReadOnly Kilograms As Double
        Friend ReadOnly Display As DisplayValue
        Public Sub New(ByVal kilograms As Double, ByVal displayValue As DisplayValue)
            Me.Kilograms = kilograms
            Display = displayValue
        End Sub
        Friend Function ToXml(ByVal name As String) As XElement
            Return New XElement(name, New XElement("kg", Kilograms),
                                New XElement("display", New XAttribute("units", Display.Units), Display.Text))
        End Function
    End Class

    Public Class Weight
        Inherits HealthRecordItem
        Private Shared ReadOnly TypeId As New Guid("031657b1-ba85-4d8c-8b05-eb0cdbe71529")
        Public Property Value As WeightValue
        Public Property [When] As HealthServiceDateTime

        Friend Overrides ReadOnly Property ItemTypeId As Guid
            Get
                Return TypeId
            End Get
        End Property
        Friend Overrides Function ToXml() As XElement
            Return New XElement("weight", New XElement("when", [When].Value), Value.ToXml("value"))
        End Function
    End Class

    ''' <summary>A coded value: its text and its code in a vocabulary.</summary>
    Public Class CodableValue
        Private ReadOnly x As XElement
        Public Sub New(ByVal text As String, ByVal code As String, ByVal vocabularyName As String, ByVal family As String, ByVal version As String)
            x = New XElement("measurement-name", New XElement("text", text),
                             New XElement("code", New XAttribute("value", code), New XAttribute("vocabulary", vocabularyName),
                                          New XAttribute("family", family), New XAttribute("version", version)))
        End Sub
        Friend Function ToXml() As XElement
            Return x
        End Function
    End Class

    ''' <summary>Either a mass or a percentage (a fraction: 0.235 for 23.5 %).</summary>
    Public Class BodyCompositionValue
        Public Property MassValue As WeightValue
        Public Property PercentValue As Double?
    End Class

    Public Class BodyComposition
        Inherits HealthRecordItem
        Private Shared ReadOnly TypeId As New Guid("229fc7f6-df8e-4605-aecd-1b2067c22f3e")
        Private ReadOnly whenTaken As ApproximateDateTime
        Private ReadOnly name As CodableValue
        Private ReadOnly value As BodyCompositionValue

        Public Sub New(ByVal [when] As ApproximateDateTime, ByVal measurementName As CodableValue, ByVal compositionValue As BodyCompositionValue)
            whenTaken = [when]
            name = measurementName
            value = compositionValue
        End Sub
        Friend Overrides ReadOnly Property ItemTypeId As Guid
            Get
                Return TypeId
            End Get
        End Property
        Friend Overrides Function ToXml() As XElement
            Dim v As New XElement("value")
            If value.MassValue IsNot Nothing Then v.Add(value.MassValue.ToXml("mass-value"))
            If value.PercentValue.HasValue Then v.Add(New XElement("percent-value", value.PercentValue.Value))
            Return New XElement("body-composition", New XElement("when", whenTaken.Value), name.ToXml(), v)
        End Function
    End Class

End Namespace
