' Describes one band of measurement values from Min to Max, with its meaning (good, warning or
' bad) and the color, hatch pattern and text used to draw and label it.
Imports System
Imports System.Drawing.Drawing2D

Public Class clsMeasurementRange

    Public Enum RangeMeaning
        Bad
        Good
        Warning
    End Enum

    Public Color As Color
    Public Hatch As HatchStyle
    Public Description As String
    Public Min As Single
    Public Max As Single
    Public Meaning As RangeMeaning


    Public Sub New(ByVal aMin As Single, ByVal aMax As Single, ByVal aMeaning As RangeMeaning, ByVal aColor As Color, ByVal aHatch As HatchStyle, ByVal aDescript As String)
        Me.Min = aMin
        Me.Max = aMax
        Me.Meaning = aMeaning
        Me.Color = aColor
        Me.Hatch = aHatch
        Me.Description = aDescript

    End Sub

End Class
