'------------------------------------------------------------------------------
' Strongly typed access to My Project\Resources.resx, written in the form of the
' resource designer's output.
'------------------------------------------------------------------------------

Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Challenge.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        ''' <summary>
        ''' The client information template: a header line and no rows.
        ''' </summary>
        Friend ReadOnly Property client() As String
            Get
                Return ResourceManager.GetString("client", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' The session types template, one row per session type.
        ''' </summary>
        Friend ReadOnly Property session_types() As String
            Get
                Return ResourceManager.GetString("session_types", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' One line per session-type variable, telling what it does.
        ''' </summary>
        Friend ReadOnly Property Variable_Definitions() As String
            Get
                Return ResourceManager.GetString("Variable_Definitions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property tone() As Global.System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("tone", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property tone2() As Global.System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("tone2", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
