Imports Microsoft.Kinect

Partial Public Class windowInfo
    Private _sensor As KinectSensor
    Private _selectedSensor As KinectSensor

    ''' <summary>
    ''' Sensor is the one attached now, or Nothing when none is.
    ''' </summary>
    Public Sub New(ByVal Sensor As KinectSensor)
        InitializeComponent()
        _sensor = Sensor
        ' Starts equal to the passed sensor, so closing without picking a row leaves SensorChanged
        ' False.
        _selectedSensor = Sensor
        Dim sensors As KinectSensorCollection = KinectSensor.KinectSensors
        For i As Integer = 0 To sensors.Count - 1
            Dim item As New ListBoxItem
            item.Content = String.Concat(sensors(i).DeviceConnectionId, " - ", sensors(i).Status.ToString)
            ' Tag keeps the sensor itself so UseSelectedSensor can read it back from the chosen
            ' row.
            item.Tag = sensors(i)
            lstSensors.Items.Add(item)
            ' Is compares references; when Sensor is Nothing no row matches and none is selected.
            If sensors(i) Is Sensor Then lstSensors.SelectedIndex = i
        Next
        If sensors.Count = 0 Then lblNoSensor.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' True when the sensor taken differs from the one passed in.
    ''' </summary>
    Public ReadOnly Property SensorChanged As Boolean
        Get
            ' Compares references: passing Nothing and picking no row gives False.
            Return _selectedSensor IsNot _sensor
        End Get
    End Property
    Public ReadOnly Property SelectedSensor As KinectSensor
        Get
            Return _selectedSensor
        End Get
    End Property

    Private Sub UseSelectedSensor() Handles btnUseSensor.Click
        Dim item As ListBoxItem = TryCast(lstSensors.SelectedItem, ListBoxItem)
        ' With no row selected, the earlier sensor is kept and the window still closes.
        If item IsNot Nothing Then _selectedSensor = CType(item.Tag, KinectSensor)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Leaves _selectedSensor untouched, so SensorChanged reads False.
    ''' </summary>
    Private Sub CloseWindow() Handles btnClose.Click
        Me.Close()
    End Sub
End Class
