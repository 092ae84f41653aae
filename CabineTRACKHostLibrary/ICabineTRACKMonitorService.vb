''' <summary>
''' A WCF duplex contract: every client must hold a session, calls the five operations, and the
''' service can call the client back with Ping and alarm updates, both one-way, so the service never
''' waits for the client to reply.
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required, CallbackContract:=GetType(ICabineTRACKMonitorServiceCallback))>
Public Interface ICabineTRACKMonitorService
    <OperationContract> Function GetVersion() As String
    <OperationContract> Sub Subscribe()
    <OperationContract> Sub Unsubscribe()
    <OperationContract> Function GetAllActiveAlarms() As List(Of AlarmObservation)
    <OperationContract> Sub ClearAlarmByStation(AlarmObs As AlarmObservation)
End Interface

Public Interface ICabineTRACKMonitorServiceCallback
    <OperationContract(IsOneWay:=True)> Sub Ping()
    <OperationContract(IsOneWay:=True)> Sub UpdateAvailableAlarm(Alarm As AlarmObservation)
End Interface
