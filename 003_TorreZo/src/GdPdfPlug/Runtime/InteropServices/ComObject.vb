Namespace GdPdfPlug.Runtime.InteropServices
    ''' <summary>
    ''' Base of the wrappers around a native document object: holds the object and releases it
    ''' (when it is disposable) on Dispose.
    ''' </summary>
    Public MustInherit Class ComObject(Of T As Class)
        Inherits GdPdfPlug.Disposable

        Private m_NativeObject As T

        Protected Sub New(ByVal nativeObject As T)
            m_NativeObject = nativeObject
        End Sub

        Protected ReadOnly Property NativeObject As T
            Get
                If m_NativeObject Is Nothing Then Throw New ObjectDisposedException(Me.GetType.Name)
                Return m_NativeObject
            End Get
        End Property

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Dim oDisposable As IDisposable = TryCast(m_NativeObject, IDisposable)
            If oDisposable IsNot Nothing Then oDisposable.Dispose()
            m_NativeObject = Nothing
        End Sub
    End Class
End Namespace
