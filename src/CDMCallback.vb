Imports System.Windows.Forms
Imports CefSharp
Imports CefSharp.WinForms
''' <summary>
''' Callback handed to CefSharp when registering the content decryption module.
''' </summary>
Class CDMCallback
    Implements IRegisterCdmCallback
    Public Sub New()
    End Sub

    Private disposedValue As Boolean ' To detect redundant calls
    Public ReadOnly Property IsDisposed As Boolean Implements IRegisterCdmCallback.IsDisposed
        Get
            Return disposedValue
        End Get
    End Property
    ''' <summary>
    ''' The registration result is not inspected.
    ''' </summary>
    Public Sub OnRegistrationComplete(registration As CefSharp.CdmRegistration) Implements CefSharp.IRegisterCdmCallback.OnRegistrationComplete
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Nothing is held, so disposing only records that it happened.
        disposedValue = True
    End Sub
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IRegisterCdmCallback.Dispose
        Dispose(True)
    End Sub
End Class
