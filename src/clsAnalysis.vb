' Builds and updates a ZedGraph display of horizontal strip charts, one pane per measurement
' field, each showing colored range bands, a goal marker and a box for the selected measurement's
' value. The constructor clears the control's master pane and adds one pane per field, with the
' field name as its Tag. For topic views it also adds user-info and date/time texts, and every
' later method finds a pane by comparing its Tag to a field name. RefreshDataset sets fixed X
' scales and reloads data, and RefreshRanges clears each pane, redraws its bands and then calls
' RefreshGoals. RefreshMeasurement replaces only objects tagged "Value", so it must run after
' RefreshRanges or its marker is wiped. ModifyForPrinting and RestoreFromPrinting are meant to be
' used as a pair, and Draw renders onto any Graphics and then puts back the on-screen layout.
Imports System.Data.SqlServerCe

Public Class clsAnalysis
    Implements IDisposable

    ''' <summary>
    ''' Every pane and text this class manages lives in this control's MasterPane, and the
    ''' constructor empties that pane's lists, so one instance owns the whole control.
    ''' </summary>
    Public GraphControl As ZedGraph.ZedGraphControl     'graph control on TimeLine form

    Private disposed As Boolean = False                 'has Dispose been called?
    ''' <summary>
    ''' Opened by the constructor and kept for the life of the instance; it is released only through
    ''' Dispose(True).
    ''' </summary>
    Private Conn As SqlCeConnection                     'local copies of form objects

    ''' <summary>
    ''' Layout used on screen, kept so Draw and RestoreFromPrinting can return to it after switching
    ''' to another layout.
    ''' </summary>
    Private locPaneLayout As ZedGraph.PaneLayout        'layout for subpanes
    Private locMarginBottom As Single                   'bottom margin set by New, put back by RestoreFromPrinting
    Private Const MARGIN_ALL As Integer = 5
    Private Const MARGIN_TOP As Integer = 25            'margin sizes
    Private Const MARGIN_BOTTOM As Integer = 20
    ''' <summary>
    ''' Y position of the master texts as a fraction of the master pane height; RestoreFromPrinting
    ''' sets the texts back to this absolute value, which undoes any shift ModifyForPrinting made.
    ''' </summary>
    Private Const MASTER_TEXT_TOP As Double = 0.02


    Private Const PRINT_MARGIN As Integer = 2

    ''' <summary>
    ''' Public disposal path: it releases the connection and tells the garbage collector no
    ''' finalizer work remains.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The disposed flag makes repeated calls harmless, because the connection is disposed only on
    ''' the first call that has disposing True.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                If Conn IsNot Nothing Then Conn.Dispose()
            End If
        End If
        Me.disposed = True
    End Sub
    ''' <summary>
    ''' Sets up the master pane from scratch: margins, the optional header texts, one pane per entry
    ''' of analyzeFields, the color scheme, then a single-column layout. A duplicate field name
    ''' produces two panes with the same Tag, and later lookups stop at the first one.
    ''' </summary>
    Public Sub New(ByVal theControl As ZedGraph.ZedGraphControl, ByVal analyzeFields() As String, ByVal forTopic As Boolean)
        GraphControl = theControl

        ' Starts from empty pane and text lists so each field gets exactly one pane, and a reopened
        ' database one user info and one date/time text.
        GraphControl.MasterPane.PaneList.Clear()
        GraphControl.MasterPane.GraphObjList.Clear()
        GraphControl.MasterPane.Border.IsVisible = False
        GraphControl.MasterPane.Margin.All = MARGIN_ALL
        GraphControl.MasterPane.Margin.Top = MARGIN_TOP
        ' Topic views get a 20-unit bottom margin and others 40; the chosen value is saved next
        ' because ModifyForPrinting zeroes the margins.
        If forTopic Then
            GraphControl.MasterPane.Margin.Bottom = MARGIN_BOTTOM
        Else
            GraphControl.MasterPane.Margin.Bottom = 40
        End If
        locMarginBottom = GraphControl.MasterPane.Margin.Bottom
        GraphControl.MasterPane.InnerPaneGap = 15

        'add user info and date/time text objects
        Dim theText As ZedGraph.TextObj
        ' The header texts exist only for topic views; otherwise RefreshMeasurement and
        ' RefreshRanges find no "DateTime" or "UserInfo" tag and quietly skip the header update.
        If forTopic Then
            theText = New ZedGraph.TextObj("User Info", 0.99, MASTER_TEXT_TOP, ZedGraph.CoordType.PaneFraction)
            theText.Location.AlignH = ZedGraph.AlignH.Right
            theText.Location.AlignV = ZedGraph.AlignV.Top
            theText.FontSpec.Size = 10
            theText.FontSpec.Border.IsVisible = False
            theText.FontSpec.Fill.IsVisible = False
            theText.FontSpec.IsBold = False
            ' The Tag is the only key RefreshRanges uses to find this text again.
            theText.Tag = "UserInfo"
            theText.ZOrder = ZedGraph.ZOrder.A_InFront
            theText.FontSpec.Family = "Tahoma"
            GraphControl.MasterPane.GraphObjList.Add(theText)
        End If

        If forTopic Then
            theText = New ZedGraph.TextObj("Date/Time", 0.01, MASTER_TEXT_TOP, ZedGraph.CoordType.PaneFraction)
            theText.Location.AlignH = ZedGraph.AlignH.Left
            theText.Location.AlignV = ZedGraph.AlignV.Top
            theText.FontSpec.Border.IsVisible = False
            theText.FontSpec.Fill.IsVisible = False
            theText.FontSpec.Size = 10          'text size
            theText.FontSpec.IsBold = True      'text bold?
            theText.Tag = "DateTime"
            theText.ZOrder = ZedGraph.ZOrder.A_InFront  'draw in front of all other objects
            theText.FontSpec.Family = "Tahoma"
            GraphControl.MasterPane.GraphObjList.Add(theText)
        End If

        'add the analysis panes
        Dim rect As Rectangle
        Dim fld As String
        Dim onePane As ZedGraph.GraphPane

        ' Each field becomes a 600 by 130 starting rectangle that SetLayout later resizes; the
        ' pane title is the field's display name until RefreshRanges replaces it with
        ' BuildAxisLabel.
        For Each fld In analyzeFields
            'create pane without final labels
            rect = New Rectangle(10, 10, 600, 130)
            onePane = New ZedGraph.GraphPane(rect, gMeasurementFieldInfo(fld).Name, "", "")
            onePane.Title.FontSpec.Family = "Tahoma"
            onePane.YAxis.MinSpace = 40
            onePane.Y2Axis.MinSpace = 40
            onePane.X2Axis.MinSpace = 6
            onePane.BaseDimension = 2.2
            onePane.XAxis.Scale.FontSpec.Size = 12
            onePane.Legend.IsVisible = False
            onePane.Border.IsVisible = False                    'hide border
            onePane.Title.IsVisible = True
            onePane.Title.FontSpec.Size = 14
            onePane.XAxis.MajorTic.IsOutside = False
            onePane.XAxis.MinorTic.IsOutside = False
            onePane.XAxis.MajorGrid.IsVisible = True
            onePane.XAxis.MinorGrid.IsVisible = True
            ' Both Y axes are hidden, so each pane is a single horizontal bar in which the X axis
            ' carries the measured value.
            onePane.YAxis.IsVisible = False
            onePane.Y2Axis.IsVisible = False
            onePane.Margin.All = 0
            onePane.Tag = fld           'use tag field to identify thisGraphPane object
            GraphControl.MasterPane.Add(onePane)
        Next fld

        ' The flag test converts to True when the TCEScheme bit is set, which selects the black
        ' background. It runs after the panes and texts are added so they are recolored too.
        SetColorScheme(gProgramIdentity And TLConstants.ProgramIdentityFlags.TCEScheme)


        ' The layout is stored before it is applied so Draw can restore it after rendering with a
        ' different layout.
        locPaneLayout = ZedGraph.PaneLayout.SingleColumn
        GraphControl.MasterPane.SetLayout(GraphControl.CreateGraphics, ZedGraph.PaneLayout.SingleColumn)
        GraphControl.MasterPane.AxisChange()

        ' The connection is created last; if pane setup throws, the constructor ends before any
        ' connection exists.
        Conn = NewConnection("")            'open database connection
    End Sub


    ''' <summary>
    ''' Marks the current row of aBindingSource on each field's pane: it removes the pane's old
    ''' "Value" objects, adds a dark box centered near the value, and puts a bold label above the
    ''' chart, widening the X scale when the value falls outside it. The header date/time text is
    ''' updated first.
    ''' </summary>
    Public Sub RefreshMeasurement(ByVal analyzeFields() As String, ByVal aBindingSource As BindingSource, ByVal showUnits As TLConstants.Units,
                                  ByVal analysisInfo As TLConstants.AnalysisInfoFlags)
        Dim locPane As ZedGraph.GraphPane = Nothing
        Dim locTextObj As ZedGraph.TextObj
        Dim locBoxObj As ZedGraph.BoxObj
        Dim locGraphObj As ZedGraph.GraphObj
        Dim deleted As Boolean
        Dim downValue As Single, downString As String
        Dim upValue As Single, upString As String, charSize As Single
        Dim fld As String

        Try
            'get date/time of selected measurement and write to lower box
            For Each locGraphObj In GraphControl.MasterPane.GraphObjList
                ' Tags are compared as strings; objects with no Tag do not match and are skipped.
                If locGraphObj.Tag = "DateTime" Then
                    locTextObj = CType(locGraphObj, ZedGraph.TextObj)
                    ' Date and time are formatted separately with the system short formats and
                    ' joined by a space.
                    locTextObj.Text = Format(aBindingSource.Current("MeasDateTime"), "Short Date") & " " & Format(aBindingSource.Current("MeasDateTime"), "Short Time")
                    Exit For
                End If
            Next locGraphObj


            For Each fld In analyzeFields
                'first get the correct graph pane
                For Each locPane In GraphControl.MasterPane.PaneList
                    If locPane.Tag = fld Then Exit For
                Next locPane

                If locPane IsNot Nothing Then
                    'delete all pre-existing value boxes and text
                    Do
                        deleted = False
                        For Each locGraphObj In locPane.GraphObjList
                            If locGraphObj.Tag = "Value" Then
                                locPane.GraphObjList.Remove(locGraphObj)
                                deleted = True
                                Exit For
                            End If
                        Next locGraphObj
                    Loop While deleted


                    ' Refreshes the scale's pixel mapping for the pane's current rectangle, so
                    ' ReverseTransform below converts pixels using up-to-date sizes.
                    locPane.XAxis.Scale.SetupScaleData(locPane, locPane.XAxis)
                    ' A null field value leaves the pane with no marker, since the old one was
                    ' already removed.
                    If Not IsDBNull(aBindingSource.Current(fld)) Then
                        upValue = aBindingSource.Current(fld)
                        ' Field values stored in kilograms are multiplied by 2.20462 to show
                        ' pounds whenever the requested units are not kilograms.
                        If UCase(gMeasurementFieldInfo(fld).Units) = "KG" AndAlso showUnits <> TLConstants.Units.Kg Then upValue = upValue * 2.20462
                        ' Width of one pixel in scale units. For example, with a 0 to 100 scale
                        ' drawn over 500 pixels, charSize is 0.2.
                        charSize = locPane.XAxis.Scale.ReverseTransform(6) - locPane.XAxis.Scale.ReverseTransform(5)
                        ' The box starts one pixel-width left of the value and is three wide, so
                        ' with charSize 0.2 and value 50 it spans 49.8 to 50.4. Vertically it
                        ' covers chart fractions 0.01 through 0.99.
                        locBoxObj = New ZedGraph.BoxObj(upValue - charSize, 0.01, charSize * 3, 0.98, Color.Empty, Color.Black)
                        locBoxObj.Location.CoordinateFrame = ZedGraph.CoordType.XScaleYChartFraction
                        locBoxObj.Fill = New ZedGraph.Fill(Color.DarkGray, Color.Black, 90.0F)
                        locBoxObj.ZOrder = ZedGraph.ZOrder.A_InFront
                        locBoxObj.IsClippedToChartRect = True           'clips to chart bounds instead of pane bounds
                        locBoxObj.Tag = "Value"
                        locPane.GraphObjList.Add(locBoxObj)
                        'change X scale, if necessary, for box
                        If upValue > locPane.XAxis.Scale.Max Then
                            locPane.XAxis.Scale.Max = upValue * 1.1
                        End If
                        If upValue < locPane.XAxis.Scale.Min Then
                            locPane.XAxis.Scale.Min = upValue * 0.9
                        End If

                        'add Text to box
                        upString = Format(upValue, gMeasurementFieldInfo(fld).FormatString)

                        If (analysisInfo And TLConstants.AnalysisInfoFlags.ShowValueUnits) <> 0 Then
                            upString &= " " & UnitString(fld, showUnits, False)
                        End If

                        ' Y 0 is the top of the chart area and the text is bottom-aligned there,
                        ' so the label sits just above the chart, centered on the value.
                        locTextObj = New ZedGraph.TextObj(upString, upValue, 0.0, ZedGraph.CoordType.XScaleYChartFraction)
                        locTextObj.Location.AlignH = ZedGraph.AlignH.Center
                        locTextObj.Location.AlignV = ZedGraph.AlignV.Bottom
                        locTextObj.FontSpec.Border.IsVisible = False
                        locTextObj.FontSpec.Fill.IsVisible = False
                        locTextObj.FontSpec.Size = 12
                        locTextObj.FontSpec.IsBold = True
                        locTextObj.Tag = "Value"
                        locTextObj.ZOrder = ZedGraph.ZOrder.A_InFront
                        ' A nonzero TCEScheme bit means a black background, so the label is drawn
                        ' white to stay readable.
                        If gProgramIdentity And TLConstants.ProgramIdentityFlags.TCEScheme Then
                            locTextObj.FontSpec.FontColor = Color.White
                        End If
                        locPane.GraphObjList.Add(locTextObj)
                    End If
                End If
            Next fld

        Catch ex As Exception
            MsgBox("Error in clsAnalysis Refresh." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds each field's pane contents: it sets the header user-info text, clears every graph
    ''' object on the pane, adds one box per range of the field (in color or hatched), sets the pane
    ''' title, and finally redraws goal markers for all fields.
    ''' </summary>
    Public Sub RefreshRanges(ByVal analyzeFields() As String, ByVal showUnits As TLConstants.Units, ByVal userInfo As String,
                             ByVal analysisInfo As TLConstants.AnalysisInfoFlags)
        Dim locPane As ZedGraph.GraphPane = Nothing, hatchBrush As Drawing2D.HatchBrush
        Dim locMeasurementRange As clsMeasurementRange
        Dim locMin As Single, locMax As Single
        Dim locBoxObj As ZedGraph.BoxObj
        Dim locDictionaryEntry As KeyValuePair(Of String, clsMeasurementRange)
        Dim checkMin As Single, checkMax As Single
        Dim locGraphObj As ZedGraph.GraphObj
        Dim fld As String

        Try
            'set the user info title
            For Each locGraphObj In GraphControl.MasterPane.GraphObjList
                ' Only the first text tagged "UserInfo" is updated.
                If locGraphObj.Tag = "UserInfo" Then
                    CType(locGraphObj, ZedGraph.TextObj).Text = userInfo
                    Exit For
                End If
            Next locGraphObj


            For Each fld In analyzeFields
                'first get the correct graph pane
                For Each locPane In GraphControl.MasterPane.PaneList
                    If locPane.Tag = fld Then Exit For
                Next locPane

                If locPane IsNot Nothing Then
                    'first remove all Ranges
                    locPane.GraphObjList.Clear()

                    checkMin = 10000000 : checkMax = -1

                    'loop through all ranges
                    For Each locDictionaryEntry In gMeasurementFieldInfo(fld).Ranges
                        locMeasurementRange = locDictionaryEntry.Value
                        locMin = locMeasurementRange.Min : locMax = locMeasurementRange.Max
                        If UCase(gMeasurementFieldInfo(fld).Units) = "KG" AndAlso showUnits <> TLConstants.Units.Kg Then
                            locMin = locMin * 2.20462 : locMax = locMax * 2.20462
                        End If


                        ' Color output uses a gradient from the range color at alpha 50 to the
                        ' full color. Black-and-white output uses the range's hatch style in black
                        ' on white instead.
                        If (analysisInfo And TLConstants.AnalysisInfoFlags.BlackAndWhite) = 0 Then
                            'add a colored range box with a "shadow"
                            locBoxObj = New ZedGraph.BoxObj(locMin, 0.1, locMax - locMin, 0.8, Color.Empty, locMeasurementRange.Color)
                            locBoxObj.Fill = New ZedGraph.Fill(Color.FromArgb(50, locMeasurementRange.Color), locMeasurementRange.Color, 90.0F)
                        Else
                            locBoxObj = New ZedGraph.BoxObj(locMin, 0.1, locMax - locMin, 0.8, Color.Black, Color.Empty)
                            hatchBrush = New Drawing2D.HatchBrush(locMeasurementRange.Hatch, Color.Black, Color.White)
                            locBoxObj.Fill = New ZedGraph.Fill(hatchBrush)
                        End If
                        locBoxObj.Location.CoordinateFrame = ZedGraph.CoordType.XScaleYChartFraction
                        ' Drawn behind the grid so grid lines stay visible across the bands.
                        locBoxObj.ZOrder = ZedGraph.ZOrder.F_BehindGrid
                        locBoxObj.IsClippedToChartRect = True   'make sure range goes to end of x-axis

                        locPane.GraphObjList.Add(locBoxObj)

                        'remember largest,smallest values in graph
                        If checkMin > locMin Then checkMin = locMin
                        If checkMax < locMax Then checkMax = locMax
                    Next locDictionaryEntry


                    ' BuildAxisLabel provides the title text that includes units. The HideTitle
                    ' flag only hides the title; the text is still set.
                    locPane.Title.Text = BuildAxisLabel(fld, showUnits, 0)
                    If (analysisInfo And TLConstants.AnalysisInfoFlags.HideTitle) = 0 Then locPane.Title.IsVisible = True Else locPane.Title.IsVisible = False

                End If
            Next fld

            'do goal line now (every pane cleared) so we always get one line
            RefreshGoals(analyzeFields, showUnits, analysisInfo)

        Catch ex As Exception
            MsgBox("Error in clsAnalysis RefreshRanges." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Adds goal objects to each field's pane without removing existing ones, so it relies on
    ''' RefreshRanges having cleared the pane first. Calling it twice in a row would stack duplicate
    ''' goal objects.
    ''' </summary>
    Public Sub RefreshGoals(ByVal analyzeFields() As String, ByVal showUnits As TLConstants.Units, ByVal analysisInfo As TLConstants.AnalysisInfoFlags)
        Dim locPane As ZedGraph.GraphPane = Nothing
        Dim locLineObj As ZedGraph.LineObj, locTextObj As ZedGraph.TextObj
        Dim goal As Single
        Dim fld As String

        Try
            For Each fld In analyzeFields
                'first get the correct graph pane
                For Each locPane In GraphControl.MasterPane.PaneList
                    If locPane.Tag = fld Then Exit For
                Next locPane

                If locPane IsNot Nothing Then
                    ' Refreshes the pixel mapping before the scale is adjusted, as in
                    ' RefreshMeasurement.
                    locPane.XAxis.Scale.SetupScaleData(locPane, locPane.XAxis)

                    'next draw goal
                    If gMeasurementFieldInfo(fld).Goal <> clsMeasurementInfo.ANALYSIS_INVALID Then
                        goal = gMeasurementFieldInfo(fld).Goal
                        If UCase(gMeasurementFieldInfo(fld).Units) = "KG" AndAlso showUnits <> TLConstants.Units.Kg Then
                            goal = goal * 2.20462
                        End If
                        'change X scale, if necessary, for box
                        If goal > locPane.XAxis.Scale.Max Then locPane.XAxis.Scale.Max = goal * 1.1
                        If goal < locPane.XAxis.Scale.Min Then locPane.XAxis.Scale.Min = goal * 0.9

                        ' The default style is two short black segments with a vertical "goal"
                        ' label between them; the SimpleGoal flag selects a single dashed red line
                        ' instead.
                        If (analysisInfo And TLConstants.AnalysisInfoFlags.SimpleGoal) = 0 Then
                            'new-style goal line
                            locLineObj = New ZedGraph.LineObj(Color.Black, goal, 0.0, goal, locPane.Y2Axis.Scale.Max / 5)
                            locLineObj.ZOrder = ZedGraph.ZOrder.A_InFront
                            locLineObj.IsClippedToChartRect = True
                            locLineObj.Tag = "Goal"
                            locLineObj.Line.Width = locLineObj.Line.Width * 2
                            locPane.GraphObjList.Add(locLineObj)

                            locLineObj = New ZedGraph.LineObj(Color.Black, goal, locPane.Y2Axis.Scale.Max * 0.8, goal, locPane.Y2Axis.Scale.Max)
                            locLineObj.ZOrder = ZedGraph.ZOrder.A_InFront
                            locLineObj.IsClippedToChartRect = True
                            locLineObj.Line.Width = locLineObj.Line.Width * 2
                            locLineObj.Tag = "Goal"
                            locPane.GraphObjList.Add(locLineObj)

                            ' Placed at half the chart height and rotated 90 degrees, so it reads
                            ' vertically in the gap between the two segments.
                            locTextObj = New ZedGraph.TextObj("goal", goal, 0.5, ZedGraph.CoordType.XScaleYChartFraction)
                            locTextObj.Location.AlignH = ZedGraph.AlignH.Center
                            locTextObj.Location.AlignV = ZedGraph.AlignV.Center
                            locTextObj.FontSpec.Border.IsVisible = False
                            locTextObj.FontSpec.Fill.IsVisible = False
                            locTextObj.FontSpec.Size = 12          'text size
                            locTextObj.FontSpec.IsBold = False      'text bold?
                            locTextObj.FontSpec.Angle = 90
                            locTextObj.Tag = "Goal"
                            locTextObj.ZOrder = ZedGraph.ZOrder.A_InFront  'draw in front of all other objects
                            locTextObj.FontSpec.FontColor = Color.Black
                            locPane.GraphObjList.Add(locTextObj)
                        Else
                            'old-style goal line
                            locLineObj = New ZedGraph.LineObj(Color.Red, goal, 0.0, goal, locPane.Y2Axis.Scale.Max)
                            locLineObj.ZOrder = ZedGraph.ZOrder.A_InFront
                            locLineObj.IsClippedToChartRect = True
                            locLineObj.Tag = "Goal"
                            locLineObj.Line.Style = Drawing.Drawing2D.DashStyle.Dash
                            locLineObj.Line.Width = locLineObj.Line.Width * 2
                            locPane.GraphObjList.Add(locLineObj)
                        End If
                    End If
                End If
            Next fld

        Catch ex As Exception
            MsgBox("Error in clsAnalysis RefreshGoals." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Resets each pane's X scale to the field's fixed default range, falling back to 0 to 100, and
    ''' then asks theMeasurements to reload only the analyzed columns plus DeviceName.
    ''' </summary>
    Public Sub RefreshDataset(ByVal analyzeFields() As String, ByVal theMeasurements As clsMeasurements, ByVal analysisSource As TLConstants.MeasurementSource)
        Dim locPane As ZedGraph.GraphPane, lowScale As Single, upScale As Single
        Dim locSelectFields As String = ""
        Dim locSelectExtra As String = ""

        Try
            For Each fld As String In analyzeFields
                For Each locPane In GraphControl.MasterPane.PaneList
                    If locPane.Tag = fld Then
                        'get fixed axis settings for this parameter
                        If (gMeasurementFieldInfo(fld).DefaultAnalysisMin <> clsMeasurementInfo.ANALYSIS_INVALID) And gMeasurementFieldInfo(fld).DefaultAnalysisMax <> clsMeasurementInfo.ANALYSIS_INVALID Then
                            lowScale = gMeasurementFieldInfo(fld).DefaultAnalysisMin : upScale = gMeasurementFieldInfo(fld).DefaultAnalysisMax
                        Else
                            lowScale = 0 : upScale = 100
                        End If
                        locPane.XAxis.Scale.Min = lowScale
                        locPane.XAxis.Scale.Max = upScale
                        ' Recomputes the axis after the manual limits so later transforms use
                        ' them.
                        locPane.AxisChange()
                        Exit For
                    End If
                Next locPane
            Next

            ' With no measurements object, only the scales are reset.
            If theMeasurements IsNot Nothing Then
                'create the minimal list of fields to read only fields needed (this helps reduce memory usage)
                locSelectFields = ""
                For Each fld As String In analyzeFields
                    locSelectFields &= fld & ","
                Next
                ' For fields A and B the list becomes "A,B,DeviceName".
                locSelectFields &= "DeviceName"

                'refresh measurements variable and associated BindingSource
                theMeasurements.RefreshMeasurementsDataset(analysisSource, locSelectFields, locSelectExtra, True, -1, "")
            End If

        Catch ex As Exception
            MsgBox("Error in RefreshDataset." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "Error")
        Finally
            ' Leaves the shared connection closed after the reload, whether or not it succeeded.
            If Conn.State = ConnectionState.Open Then Conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Switches the control, master pane, header texts and every pane between a black background
    ''' with white text and a white background with dark text. Called with False for printing and
    ''' True to go back.
    ''' </summary>
    Public Sub SetColorScheme(ByVal blackBack As Boolean)
        Dim locPane As ZedGraph.GraphPane
        Dim theObject As ZedGraph.GraphObj

        If blackBack Then
            'first black background color scheme
            GraphControl.BackColor = Color.Black
            GraphControl.MasterPane.Fill.Color = Color.Black
        Else
            'now white background color scheme
            GraphControl.BackColor = Color.White
            GraphControl.MasterPane.Fill.Color = Color.White
        End If

        ' Every master-level text changes color, which here means the user-info and date/time
        ' texts.
        For Each theObject In GraphControl.MasterPane.GraphObjList
            If TypeOf theObject Is ZedGraph.TextObj Then
                If blackBack Then
                    CType(theObject, ZedGraph.TextObj).FontSpec.FontColor = Color.White
                Else
                    CType(theObject, ZedGraph.TextObj).FontSpec.FontColor = Color.Black
                End If
            End If
        Next theObject

        For Each locPane In GraphControl.MasterPane.PaneList
            If blackBack Then
                locPane.Title.FontSpec.FontColor = Color.White
                locPane.XAxis.Title.FontSpec.FontColor = Color.White
                locPane.YAxis.Title.FontSpec.FontColor = Color.White
                locPane.Y2Axis.Title.FontSpec.FontColor = Color.White
                locPane.XAxis.Scale.FontSpec.FontColor = Color.White
                locPane.YAxis.Scale.FontSpec.FontColor = Color.White
                locPane.Y2Axis.Scale.FontSpec.FontColor = Color.White

                locPane.Fill = New ZedGraph.Fill(Color.Black)
                ' Only the first "Value" text on each pane is recolored; RefreshMeasurement adds
                ' one per pane.
                For Each theObject In locPane.GraphObjList
                    If theObject.Tag = "Value" And TypeOf theObject Is ZedGraph.TextObj Then
                        CType(theObject, ZedGraph.TextObj).FontSpec.FontColor = Color.White
                        Exit For
                    End If
                Next theObject
            Else
                locPane.Title.FontSpec.FontColor = Color.FromArgb(&HFF204B8E)
                locPane.XAxis.Title.FontSpec.FontColor = Color.Black
                locPane.YAxis.Title.FontSpec.FontColor = Color.Black
                locPane.Y2Axis.Title.FontSpec.FontColor = Color.Black
                locPane.XAxis.Scale.FontSpec.FontColor = Color.Black
                locPane.YAxis.Scale.FontSpec.FontColor = Color.Black
                locPane.Y2Axis.Scale.FontSpec.FontColor = Color.Black
                locPane.Fill = New ZedGraph.Fill(Color.White)
                For Each theObject In locPane.GraphObjList
                    If theObject.Tag = "Value" And TypeOf theObject Is ZedGraph.TextObj Then
                        CType(theObject, ZedGraph.TextObj).FontSpec.FontColor = Color.Black
                        Exit For
                    End If
                Next theObject
            End If
        Next locPane
    End Sub

    ''' <summary>
    ''' Prepares the control for printed output: it zeroes the master margins, shows theTitle as the
    ''' master title, moves the header texts down to clear it, and switches a black scheme to white.
    ''' RestoreFromPrinting undoes each of these steps.
    ''' </summary>
    Public Sub ModifyForPrinting(ByVal theTitle As String)
        Dim lineCount As Single
        Dim theObject As ZedGraph.GraphObj
        Dim theArray() As String

        GraphControl.MasterPane.Margin.All = 0

        'set master title (form title is in text field)
        theArray = Split(theTitle, vbLf)
        ' The title's line count is the number of LF-separated parts, so text without a line feed
        ' counts as one line.
        lineCount = theArray.Count
        GraphControl.MasterPane.Title.Text = theTitle
        GraphControl.MasterPane.Title.IsVisible = True

        'move all texts down, depending on number of lines in title
        For Each theObject In GraphControl.MasterPane.GraphObjList
            If TypeOf theObject Is ZedGraph.TextObj Then
                ' Each title line moves the texts down 0.04 of the pane height; a two-line title
                ' moves them from 0.02 to 0.10. The shift adds to the current position, so a
                ' second call before RestoreFromPrinting moves them further.
                CType(theObject, ZedGraph.TextObj).Location.Y = CType(theObject, ZedGraph.TextObj).Location.Y + (lineCount * 0.04)
            End If
        Next


        ' Printing always uses the white scheme when the program runs with the black TCE scheme.
        If gProgramIdentity And TLConstants.ProgramIdentityFlags.TCEScheme Then SetColorScheme(False)
    End Sub
    Public Sub RestoreFromPrinting()
        Dim theObject As ZedGraph.GraphObj

        GraphControl.MasterPane.Margin.All = MARGIN_ALL
        GraphControl.MasterPane.Margin.Top = MARGIN_TOP
        GraphControl.MasterPane.Margin.Bottom = locMarginBottom

        GraphControl.MasterPane.Title.IsVisible = False

        For Each theObject In GraphControl.MasterPane.GraphObjList
            If TypeOf theObject Is ZedGraph.TextObj Then
                ' Sets the absolute position, not a reverse shift, so it gives the same result
                ' however many times ModifyForPrinting ran.
                theObject.Location.Y = MASTER_TEXT_TOP
            End If
        Next

        ' Brings back the black scheme that ModifyForPrinting replaced.
        If gProgramIdentity And TLConstants.ProgramIdentityFlags.TCEScheme Then SetColorScheme(True)
        ' Lays the panes out again for the restored margins and hidden title (Draw kept the printing ones).
        Using g As Graphics = GraphControl.CreateGraphics
            GraphControl.MasterPane.SetLayout(g, locPaneLayout)
        End Using
    End Sub

    ''' <summary>
    ''' This setter and the ones after it apply a single setting to every pane in the master pane;
    ''' none of them redraws or recomputes the layout.
    ''' </summary>
    Public Sub SetBaseDimension(ByVal newDim As Single)
        Dim locPane As ZedGraph.GraphPane
        For Each locPane In GraphControl.MasterPane.PaneList
            locPane.BaseDimension = newDim
        Next locPane
    End Sub
    Public Sub SetMarginAll(ByVal newMargin As Single)
        Dim locPane As ZedGraph.GraphPane
        For Each locPane In GraphControl.MasterPane.PaneList
            locPane.Margin.All = newMargin
        Next locPane
    End Sub
    Public Sub SetMarginBottom(ByVal newMargin As Single)
        Dim locPane As ZedGraph.GraphPane
        For Each locPane In GraphControl.MasterPane.PaneList
            locPane.Margin.Bottom = newMargin
        Next locPane
    End Sub
    Public Sub SetYAxisMinSpace(ByVal newMinSpace As Single)
        Dim locPane As ZedGraph.GraphPane
        For Each locPane In GraphControl.MasterPane.PaneList
            locPane.YAxis.MinSpace = newMinSpace
            locPane.Y2Axis.MinSpace = newMinSpace
        Next locPane
    End Sub
    Public Sub SetXAxisGrid(ByVal showMajor As Boolean, ByVal showMinor As Boolean)
        Dim locPane As ZedGraph.GraphPane
        For Each locPane In GraphControl.MasterPane.PaneList
            locPane.XAxis.MajorGrid.IsVisible = showMajor
            locPane.XAxis.MinorGrid.IsVisible = showMinor
        Next locPane
    End Sub
    Public Sub SetXAxisTicks(ByVal showMajor As Boolean, ByVal showMinor As Boolean)
        Dim locPane As ZedGraph.GraphPane
        For Each locPane In GraphControl.MasterPane.PaneList
            ' Each flag controls both the inside tics and the tics on the opposite side of the
            ' chart together.
            locPane.XAxis.MajorTic.IsInside = showMajor
            locPane.XAxis.MajorTic.IsOpposite = showMajor
            locPane.XAxis.MinorTic.IsInside = showMinor
            locPane.XAxis.MinorTic.IsOpposite = showMinor
        Next locPane
    End Sub

    ''' <summary>
    ''' Renders the whole master pane into inRect on the Graphics e, such as a printer page, using
    ''' newLayout and optional smaller margins and font scaling. Afterwards it puts back margins,
    ''' fonts, titles, the stored layout and the on-screen rectangle.
    ''' </summary>
    Public Sub Draw(ByVal e As Graphics, ByVal inRect As RectangleF, ByVal newLayout As ZedGraph.PaneLayout, Optional ByVal minMargins As Boolean = True,
                    Optional ByVal scaleFonts As Boolean = False)
        Dim locPane As ZedGraph.GraphPane
        Dim g As Graphics
        Dim titleSize As Single
        Dim titleBold As Boolean
        Dim titleVisible As Boolean
        Dim marginTop As Single
        Dim marginBottom As Single
        Dim rct As New RectangleF

        ' The control's own Graphics is used to set and restore the layout, while the drawing
        ' itself goes to e.
        g = GraphControl.CreateGraphics
        rct = GraphControl.MasterPane.Rect

        marginTop = GraphControl.MasterPane.Margin.Top
        marginBottom = GraphControl.MasterPane.Margin.Bottom

        ' Minimal margins of 8 at the top and 2 at the bottom apply only to this render; the saved
        ' values are restored below.
        If minMargins Then
            'use this until merge with main lite version
            GraphControl.MasterPane.Margin.Top = 8
            GraphControl.MasterPane.Margin.Bottom = 2
        End If

        'set the layout first
        GraphControl.MasterPane.SetLayout(g, newLayout)


        'change title size
        For Each locPane In GraphControl.MasterPane.PaneList
            locPane.IsFontsScaled = scaleFonts
            titleSize = locPane.Title.FontSpec.Size
            ' During the render, titles use the X scale font size and are forced visible, so even
            ' panes with HideTitle show their names in output.
            locPane.Title.FontSpec.Size = locPane.XAxis.Scale.FontSpec.Size
            titleBold = locPane.Title.FontSpec.IsBold
            titleVisible = locPane.Title.IsVisible
            locPane.Title.IsVisible = True
        Next locPane

        'size based on font scaling
        GraphControl.MasterPane.IsFontsScaled = scaleFonts
        'resize master pane
        GraphControl.MasterPane.ReSize(e, inRect)
        'redraw everything
        GraphControl.MasterPane.Draw(e)
        'restore font scaling
        GraphControl.MasterPane.IsFontsScaled = True

        'put title size back
        For Each locPane In GraphControl.MasterPane.PaneList
            ' Font scaling is switched back on for screen display after the render.
            locPane.IsFontsScaled = True
            locPane.Title.FontSpec.Size = titleSize
            locPane.Title.FontSpec.IsBold = titleBold
            locPane.Title.IsVisible = titleVisible
        Next locPane

        'put margin back
        GraphControl.MasterPane.Margin.Top = marginTop
        ' The margins must be restored before the layout is reset, because SetLayout positions the
        ' panes inside them.
        GraphControl.MasterPane.Margin.Bottom = marginBottom

        'set the layout back
        GraphControl.MasterPane.SetLayout(g, locPaneLayout)
        'resize master pane back
        GraphControl.MasterPane.ReSize(g, rct)
        ' Draw creates and releases its own Graphics; e belongs to the caller.
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Builds and runs a SELECT on Measurements for the current user with Status 1, optionally
    ''' limited to one source. It returns an open reader, or Nothing if the connection is not open
    ''' or the query fails.
    ''' </summary>
    Private Function ReadData(ByVal theMeasSource As TLConstants.MeasurementSource, Optional ByVal selectFields As String = "",
                              Optional ByVal selectExtra As String = "", Optional ByVal isAggregate As Boolean = False) As SqlCeDataReader
        Dim Cmd As SqlCeCommand = Nothing, Rdr As SqlCeDataReader = Nothing
        Dim SQLstring As String

        ' An empty field list selects all columns; otherwise the key columns are appended below
        ' when missing.
        If Len(selectFields) = 0 Then
            SQLstring = "SELECT * FROM Measurements WHERE MeasUserID=" & gdCurrentUserID & " AND Status=" & 1
        Else
            If Not isAggregate Then
                ' Non-aggregate reads always include the ID, user, status and date columns. For
                ' "A,B" the list becomes "A,B,MeasID,MeasUserID,Status,MeasDateTime". The check is
                ' a substring search, so a longer column name containing one of these also counts
                ' as present.
                If InStr(1, selectFields, "MeasID") <= 0 Then selectFields &= ",MeasID"
                If InStr(1, selectFields, "MeasUserID") <= 0 Then selectFields &= ",MeasUserID"
                If InStr(1, selectFields, "Status") <= 0 Then selectFields &= ",Status"
                If InStr(1, selectFields, "MeasDateTime") <= 0 Then selectFields &= ",MeasDateTime"
            End If

            SQLstring = "SELECT " & selectFields & " FROM Measurements WHERE MeasUserID=" & gdCurrentUserID & " AND Status=" & 1
        End If

        ' MeasurementSource.All adds no source filter.
        If theMeasSource <> TLConstants.MeasurementSource.All Then SQLstring &= " AND Source=" & theMeasSource

        'add selectExtra and sort if not Aggregate
        If Not isAggregate Then SQLstring &= " " & selectExtra & "  ORDER BY MeasDateTime"

        Try
            ' Runs only on an already open connection; this function never opens one.
            If Conn.State = ConnectionState.Open Then
                Cmd = NewCommand(SQLstring, Conn)
                ' CloseConnection makes the shared connection close when the caller closes the
                ' returned reader.
                Rdr = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
            End If

            'could return nothing if no records
        Catch ex As Exception
            MsgBox("Error in ReadData." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "Error")
        Finally
            ' The command is disposed right away; the returned reader stays usable until the
            ' caller closes it.
            If Cmd IsNot Nothing Then Cmd.Dispose()
        End Try
        Return Rdr
    End Function
End Class
