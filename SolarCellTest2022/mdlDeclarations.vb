''' <summary>
''' Holds program-wide state as public module fields: the main view model, demo flag, instrument
''' list with per-kind counters, SMUs, measuring flag and parameter and channel lists, shared by all
''' code without locking.
''' </summary>
Module mdlDeclarations


    Public testLogDir As String
    Public mainVM As New clsMainVM
    ''' <summary>
    ''' Starts True, so the program runs in demo mode until some code clears it.
    ''' </summary>
    Public isDemo As Boolean = True 'initial Setting

    Public instrumentList As New List(Of clsInstrumentInfo)

    ''' <summary>
    ''' Each counter starts at zero, one per channel layout plus numOther.
    ''' </summary>
    Public num1ch As Integer = 0
    Public num8ch As Integer = 0
    Public num2x8ch As Integer = 0
    Public num3x8ch As Integer = 0
    Public num4x8ch As Integer = 0
    Public numOther As Integer = 0


    'SMUs
    Public SMU As New List(Of clsSMU)

    Public flMeasuring As Boolean = False

    Public ivParamList As New List(Of clsIVparam)
    Public channelParamList As New ObjectModel.ObservableCollection(Of String)

    Public channelListCalCell As New List(Of Windows.Controls.ComboBoxItem)

    Public smu2x8CHlist As New List(Of KeyValuePair(Of Integer, Integer))
    Public smu3x8CHlist As New List(Of KeyValuePair(Of Integer, Integer))
    Public smu4x8CHlist As New List(Of KeyValuePair(Of Integer, Integer))


End Module
