'------------------------------------------------------------------------------
' My.Resources for VELLENO (from Resources.resx).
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

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("VELLENO.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property Graph_Help() As String
            Get
                Return ResourceManager.GetString("Graph_Help", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Question() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Question", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property StartImg() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("StartImg", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property StopImg() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("StopImg", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property VELLENO_Release_Notes() As String
            Get
                Return ResourceManager.GetString("VELLENO_Release_Notes", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
