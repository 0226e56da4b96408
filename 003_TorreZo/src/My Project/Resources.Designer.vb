Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to the resources of Resources.resx (the viewer's pan cursors).
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("TorreZo.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>Cursor of the pan mouse mode (hand).</summary>
        Friend ReadOnly Property hand15_19() As Byte()
            Get
                Return CType(ResourceManager.GetObject("hand15_19"), Byte())
            End Get
        End Property

        ''' <summary>Cursor of the pan mouse mode while the document is dragged.</summary>
        Friend ReadOnly Property Grabbed15_19() As Byte()
            Get
                Return CType(ResourceManager.GetObject("Grabbed15_19"), Byte())
            End Get
        End Property
    End Module
End Namespace
