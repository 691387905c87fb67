' Holds one chart's time frame, zoom and template ID and raises PropertyChanged whenever a
' property is assigned, so bound views can refresh. The constructor fills a fixed, ordered list of
' seventeen time-frame codes. indexForCurrentTimeFrame and SetTimeFrameForIndex convert between TF
' and a position in that list, which is what a picker control needs.
Imports System
Imports System.Collections.Generic
Imports RALNELOR.Mobile.Interfaces.ChartComponent
Imports System.ComponentModel
Public Class ChartSettings
    Implements INotifyPropertyChanged
    Public Const DEFAULT_MOBILE_TEMPLATE As Integer = 1648942
    Dim _bfcID As Integer
    Dim _zoom As Integer
    Dim _symbol As String
    Dim _tf As String
    Dim _templateID As Integer ' TEMPLATE_ID

    Dim timeFrames As New List(Of String)

    Public Sub New(tf As String, zoom As Integer, templateID As Integer)
        ' Fields are assigned directly here, so PropertyChanged does not fire during construction.
        _tf = tf
        _zoom = zoom
        _templateID = templateID
        timeFrames.Add("1MIN")
        timeFrames.Add("2MIN")
        timeFrames.Add("3MIN")
        timeFrames.Add("5MIN")
        timeFrames.Add("10MIN")
        timeFrames.Add("15MIN")
        timeFrames.Add("30MIN")
        timeFrames.Add("60MIN")
        timeFrames.Add("240MIN")
        timeFrames.Add("1DAY")
        timeFrames.Add("2DAY")
        timeFrames.Add("3DAY")
        timeFrames.Add("4DAY")
        timeFrames.Add("5DAY")
        timeFrames.Add("1MONTH")
        timeFrames.Add("QUARTERLY")
        timeFrames.Add("YEAR")
    End Sub

    Public Function indexForCurrentTimeFrame() As Integer
        ' The match is exact and case-sensitive: "5MIN" gives 3, while "5min", Nothing or any code
        ' not in the list gives -1.
        Return timeFrames.IndexOf(TF)
    End Function

    Public Sub SetTimeFrameForIndex(idx As Integer)
        ' Goes through the TF setter so listeners are notified; an index outside 0 to 16 throws
        ' ArgumentOutOfRangeException.
        TF = timeFrames(idx)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Property TF As String
        Get
            Return _tf
        End Get
        Set(value As String)
            _tf = value
            ' Listeners must match the lowercase names "tf", "zoom" and "templateid", not the
            ' property names. The event is raised even when the new value equals the old one.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("tf"))
        End Set
    End Property
    Public Property Zoom As Integer
        Get
            Return _zoom
        End Get
        Set(value As Integer)
            _zoom = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("zoom"))
        End Set
    End Property
    Public Property TemplateID As Integer
        Get
            Return _templateID
        End Get
        Set(value As Integer)
            _templateID = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("templateid"))
        End Set
    End Property

End Class
