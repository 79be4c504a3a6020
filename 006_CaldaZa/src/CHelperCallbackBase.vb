''' <summary>
''' Adds progress reporting to helpers through a caller-supplied callback and a shared data object.
''' Each static method records the current processing stage in the data object and then calls the
''' callback, returning its result. With no data object or no callback they return True. Stages nest
''' as document, grain and page: StartGrainCallback moves to the next grain slot, page calls count
''' within that slot, and CDocumentCallbackHolder brackets a document with begin and end calls.
''' </summary>
Public MustInherit Class CHelperCallbackBase
    Inherits CHelperBase

    Public m_Callback As ITaskProc.TPCallback = Nothing
    Public m_cbData As ITaskProc.CDataCallback = Nothing

    Public Shared Function CallbackHandler(cb As ITaskProc.TPCallback, cbData As ITaskProc.CDataCallback) As Boolean
        If IsNothing(cb) Then
            Return True
        End If
        ' The callback's Boolean result is passed back unchanged to the caller.
        Return cb(cbData)
    End Function

    Public Shared Function BeginDocumentCallback(cb As ITaskProc.TPCallback, cbData As ITaskProc.CDataCallback) As Boolean
        'callback begin to process document
        If IsNothing(cbData) Then
            Return True
        End If
        cbData.ps = ITaskProc.CDataCallback.EProcStage.BeginDoc
        Return CallbackHandler(cb, cbData)
    End Function

    Public Shared Function EndDocumentCallback(cb As ITaskProc.TPCallback, cbData As ITaskProc.CDataCallback) As Boolean
        'callback end to process document
        If IsNothing(cbData) Then
            Return True
        End If
        cbData.ps = ITaskProc.CDataCallback.EProcStage.EndDoc
        Return CallbackHandler(cb, cbData)
    End Function

    Public Shared Function StartGrainCallback(cb As ITaskProc.TPCallback, cbData As ITaskProc.CDataCallback, nTotal As Integer) As Boolean
        'callback which starts new stage or section in processing
        If IsNothing(cbData) Then
            Return True
        End If
        cbData.ps = ITaskProc.CDataCallback.EProcStage.StartGrain
        ' Advances to the next grain before indexing, so each call fills the slot one past the
        ' previous one. The grains array must have room for that slot.
        cbData.nActualGrain += 1
        cbData.grains(cbData.nActualGrain).nTotal = nTotal
        ' A negative total marks this grain's progress as invalid. A total of zero or more leaves
        ' the existing flag as it is.
        If nTotal < 0 Then
            cbData.grains(cbData.nActualGrain).bProgressIsValid = False
        End If
        Return CallbackHandler(cb, cbData)
    End Function

    Public Shared Function StartPageCallback(cb As ITaskProc.TPCallback, cbData As ITaskProc.CDataCallback, Optional nStep As Integer = 1) As Boolean
        'callback which starts processing another page
        If IsNothing(cbData) Then
            Return True
        End If
        cbData.ps = ITaskProc.CDataCallback.EProcStage.InProcess
        ' The page count is incremented on every call, but the callback runs only when
        ' DivRemainder gives 0 for the count and nStep. Otherwise True is returned without calling
        ' it.
        cbData.grains(cbData.nActualGrain).nActual += 1
        If CCommon.DivRemainder(cbData.grains(cbData.nActualGrain).nActual, nStep) = 0 Then
            Return CallbackHandler(cb, cbData)
        End If
        Return True
    End Function

    Public Shared Function EndPageCallback(cb As ITaskProc.TPCallback, cbData As ITaskProc.CDataCallback) As Boolean
        'callback after the current page has been processed
        If IsNothing(cbData) Then
            Return True
        End If
        cbData.ps = ITaskProc.CDataCallback.EProcStage.InProcess
        Return CallbackHandler(cb, cbData)
    End Function

    ''' <summary>
    ''' Meant for a Using block: construction reports the begin stage and Dispose reports the end
    ''' stage. The callbacks' return values are discarded.
    ''' </summary>
    Public Class CDocumentCallbackHolder
        Implements IDisposable

        Private m_cb As ITaskProc.TPCallback = Nothing
        Private m_cbData As ITaskProc.CDataCallback = Nothing

        Public Sub New(cb As ITaskProc.TPCallback, cbData As ITaskProc.CDataCallback)
            m_cb = cb
            m_cbData = cbData
            CHelperCallbackBase.BeginDocumentCallback(m_cb, m_cbData)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            CHelperCallbackBase.EndDocumentCallback(m_cb, m_cbData)
        End Sub
    End Class
End Class
