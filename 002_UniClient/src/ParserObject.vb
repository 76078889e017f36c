' Fetches a recordset on a background single-threaded-apartment thread from a COM object created
' on the machine named by Server, then passes the result to the Subscriber object. GetRecordset
' stores its arguments in fields, cancels any running fetch and starts InterfaceThreading, which
' reads those fields. A result goes to Subscriber.Notify and then the DataFetchComplete event, and
' an error goes to Subscriber.NotifyError. Cancel aborts a live worker and sends Subscriber a
' Nothing result.
Imports System.Runtime.InteropServices

<ComClass("F7458240-BA08-3447-93F1-01275A6A1616")> _
Public Class ParserObject
    Public Event DataFetchComplete(ByVal vData)
    Dim RemoteObject,_Subscriber As Object
    Dim WorkerThread As System.Threading.Thread
    Dim _Server As String
    Dim _Session As String
    Dim _Source As String
    Dim _MaxRecords As Object
    Dim _Updateble As Boolean
    Dim lErrNumber As Object
    Dim lErrSource, lErrDescription As String
    Dim IsAborted As Boolean
    Public Property Subscriber() As Object
        Get
            Return _Subscriber
        End Get
        Set(ByVal vNewValue As Object)
            _Subscriber = vNewValue
        End Set
    End Property
    Public Property Server() As String
        Get
            Return _Server
        End Get
        Set(ByVal vNewValue As String)
            _Server = vNewValue
        End Set
    End Property

    Public ReadOnly Property InProgress() As Boolean
        Get
            ' Returns False when no fetch has started or after Cancel has cleared the thread.
            If WorkerThread IsNot Nothing Then
                InProgress = WorkerThread.IsAlive
            End If
        End Get
    End Property

    Public Function GetRecordset(ByVal Session As String, ByVal Source As String, Optional ByVal MaxRecords As Object = 0, Optional ByVal Updateble As Boolean = False)
        ' Cancel acts only on a thread that is still alive; a finished thread is simply replaced
        ' below.
        If WorkerThread IsNot Nothing Then Cancel()
        _Session = Session
        _Source = Source
        _MaxRecords = MaxRecords
        _Updateble = Updateble
        WorkerThread = New System.Threading.Thread(AddressOf InterfaceThreading)
        ' The apartment state is set before Start because it cannot be changed once the thread is
        ' running.
        WorkerThread.ApartmentState = System.Threading.ApartmentState.STA
        WorkerThread.Start()
    End Function

    <ComVisible(True)> _
    Private Sub InterfaceThreading()
        Dim mRecordset As Object
        Try
            ' Reset on each run so that a fetch after an earlier Cancel still reports its own
            ' errors.
            IsAborted = False
            RemoteObject = CreateObject("StudMgrBO1.SysDataSrv", _Server)

            mRecordset = RemoteObject.GetRecordsetEx(_Session, _Source, _MaxRecords, _Updateble)
            RemoteObject = Nothing
            _Subscriber.Notify(mRecordset)
            mRecordset = Nothing
            RaiseEvent DataFetchComplete(Nothing)
            GC.Collect()
        Catch ex As Exception When Not TypeOf ex Is System.Threading.ThreadAbortException
            If Not IsAborted Then
                HoldError()
                RemoteObject = Nothing
                mRecordset = Nothing
                _Subscriber.NotifyError(lErrNumber, lErrSource, lErrDescription)
            End If
        End Try
    End Sub

    Private Sub HoldError()
        ' Copies the VB Err details into fields so they can be passed to NotifyError.
        lErrNumber = Err.Number
        lErrDescription = Err.Description
        lErrSource = Err.Source
    End Sub

    Public Function Cancel()
        If Not WorkerThread Is Nothing Then
            If WorkerThread.IsAlive Then
                ' Set before Abort so the worker's Catch stays silent.
                IsAborted = True
                WorkerThread.Abort()
                WorkerThread = Nothing

                RemoteObject = Nothing
                ' The subscriber receives Nothing as the result, followed by the same completion
                ' event that a normal fetch raises.
                _Subscriber.Notify(Nothing)
                RaiseEvent DataFetchComplete(Nothing)
                GC.Collect()
            End If
        End If
    End Function
End Class
