' Holds the display, editing, formatting and analysis settings for one kind of measurement, plus a
' dictionary of named value ranges that describe it. The constructor fills every field and creates
' an empty range dictionary, so Ranges starts empty rather than Nothing. Dispose only empties that
' dictionary and leaves the other fields as they are.
Imports System

Public Class clsMeasurementInfo
    Implements IDisposable

    Private disposed As Boolean = False

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                ' Ranges is a public field and could have been set to Nothing, hence the check;
                ' only the dictionary is emptied.
                If Ranges IsNot Nothing Then
                    Ranges.Clear()
                End If
            End If
        End If
        ' The flag is set even when disposing is False, so a second Dispose call does nothing.
        Me.disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' All properties are set public for direct access
    Public Enum MeasurementInfoFlags
        ''' <summary>
        ''' Values are distinct powers of two, so several can be combined with Or in Flags and
        ''' tested with And; None (0) means no flag is set.
        ''' </summary>
        None = 0
        RequiresUnder18Support = 1
        NoUnder18Ranges = 2
        Under18RangesWithSupport = 4
        IsLargerBetter = 8
        Lookup = 16
        CreatedField = 32
    End Enum
    Public Name As String
    Public EditName As String
    Public PrintName As String
    Public Units As String
    Public EditUnits As String
    Public FormatString As String
    Public Ranges As Dictionary(Of String, clsMeasurementRange)
    Public RangeDescription As String
    Public Goal As Single
    Public MinAnalyzeSpan As Single
    Public DefaultAnalysisMin As Single
    Public DefaultAnalysisMax As Single
    Public Flags As MeasurementInfoFlags

    ''' <summary>
    ''' -1 marks an analysis setting as not given; it is the default for MinAnalyzeSpan, Goal and
    ''' both default analysis bounds.
    ''' </summary>
    Public Const ANALYSIS_INVALID As Integer = -1

    Public Sub New(ByVal aName As String, ByVal aUnits As String, ByVal aEditName As String, ByVal aEditUnits As String, ByVal aFormatString As String, _
                   Optional ByVal aPrintName As String = "", Optional ByVal theFlags As MeasurementInfoFlags = MeasurementInfoFlags.None, Optional aMinAnalyzeSpan As Single = ANALYSIS_INVALID, _
                   Optional aGoal As Single = CSng(ANALYSIS_INVALID), _
                   Optional aDefaultAnalysisMin As Single = CSng(ANALYSIS_INVALID), _
                   Optional aDefaultAnalysisMax As Single = CSng(ANALYSIS_INVALID))
        Me.Name = aName
        Me.Units = aUnits 'Metric Units; English units calculated
        Me.EditName = aEditName
        Me.EditUnits = aEditUnits
        Me.FormatString = aFormatString
        Me.Goal = aGoal
        Me.Flags = theFlags
        Me.MinAnalyzeSpan = aMinAnalyzeSpan
        Me.DefaultAnalysisMin = aDefaultAnalysisMin
        Me.DefaultAnalysisMax = aDefaultAnalysisMax

        ' Len gives a length that VB treats as True when nonzero, so an empty or Nothing print
        ' name falls back to Name; a measurement named Weight with no print name prints as Weight.
        If Len(aPrintName) Then
            Me.PrintName = aPrintName
        Else
            Me.PrintName = aName
        End If
        Me.Ranges = New Dictionary(Of String, clsMeasurementRange)
        Me.RangeDescription = ""

    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function



End Class
