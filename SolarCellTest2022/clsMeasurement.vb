' Holds the settings of one scheduled measurement. Through BaseViewModel.SetProperty it raises
' change notifications for bound views only when a value actually differs. Changing status also
' asks the main view model to update its start/stop button text.
Imports MvvmHelpers

Public Class clsMeasurement
    Inherits BaseViewModel

    Private _measType As eMeasurementType = eMeasurementType.IV
    Private _status As Integer = 0
    Private _dueTime As Date
    Private _intervalTime As Double = 1 'minutes
    Private _recurrent As Boolean = False
    Private _notifyUser As Boolean = False
    Private _owner As Object
    Private _SMUindex As Integer

    Public Property measurementType As eMeasurementType
        Get
            Return _measType
        End Get
        Set(value As eMeasurementType)
            SetProperty(_measType, value)
        End Set
    End Property

    Public Property status As Integer
        Get
            Return _status
        End Get
        Set(value As Integer)
            SetProperty(_status, value)
            ' Runs after every assignment, even when SetProperty found the value unchanged and
            ' raised no notification.
            mainVM.setBtnStartStopPausedText()
        End Set
    End Property

    Public Property dueTime As Date
        Get
            Return _dueTime
        End Get
        Set(value As Date)
            SetProperty(_dueTime, value)
        End Set
    End Property

    Public Property intervalTime As Double
        Get
            Return _intervalTime
        End Get
        Set(value As Double)
            SetProperty(_intervalTime, value)
        End Set
    End Property

    Public Property recurrent As Boolean
        Get
            Return _recurrent
        End Get
        Set(value As Boolean)
            SetProperty(_recurrent, value)
        End Set
    End Property

    Public Property notifyUser As Boolean
        Get
            Return _notifyUser
        End Get
        Set(value As Boolean)
            SetProperty(_notifyUser, value)
        End Set
    End Property

    Public Property owner As Object
        Get
            Return _owner
        End Get
        Set(value As Object)
            SetProperty(_owner, value)
        End Set
    End Property

    Public Property SMUindex As Integer
        Get
            Return _SMUindex
        End Get
        Set(value As Integer)
            ' Writes the field directly, so bound views are not notified when SMUindex changes.
            _SMUindex = value
        End Set
    End Property
End Class
