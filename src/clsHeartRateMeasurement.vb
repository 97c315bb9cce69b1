Option Strict Off
Option Explicit On
Public Class clsHeartRateMeasurement
    Implements System.IDisposable
    Public HeartRate As Short
    Public BatteryData As Short
    Public Timestamp As Integer
    Public MeasurementDate As Date
    Public BatteryVoltage As Single
    Private disposed As Boolean = False
    '2.01.913 - IDisposable supports
    '----------------------------------------------------------------
    ' Dispose([Boolean])
    ' The dispose method itself.  Performs the actual releasing
    ' of managed and unmanaged resources.  As with all Dispose
    ' methods, this method should be callable multiple times
    ' without generating any exceptions.
    '----------------------------------------------------------------
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
        End If
        Me.disposed = True
    End Sub
    '----------------------------------------------------------------
    ' Dispose()
    ' Calls the Dispose([Boolean]) method above, passing true
    ' for the disposing parameter.
    '----------------------------------------------------------------
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Public Sub New(ByVal theHeartRate As Short, ByVal theBatteryData As Short, ByVal theTimestamp As Integer, ByVal readTimestamp As Integer)
        MyBase.New()
        Me.HeartRate = theHeartRate
        Me.BatteryData = theBatteryData
        Me.Timestamp = theTimestamp
        Dim dValue As Integer
        ' Each unit of timestamp difference counts as two seconds, negated to step back in time;
        ' e.g. read 100, recorded 70 gives -60. A recorded value above the read value puts the
        ' date in the future.
        dValue = (readTimestamp - theTimestamp) * -2
        ' Uses the local clock at construction time, so build this as soon as the reading arrives.
        Me.MeasurementDate = Now.AddSeconds(dValue)
    End Sub
End Class
