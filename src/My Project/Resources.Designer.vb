' Strongly typed access to My Project\Resources.resx (My.Resources).
Imports System.Resources
Imports System.Globalization

Namespace My.Resources
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module Resources
        Private resourceMan As ResourceManager

        Friend ReadOnly Property ResourceManager As ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New ResourceManager("Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Friend Property Culture As CultureInfo

        Friend ReadOnly Property ERROR_EXIT As String
            Get
                Return ResourceManager.GetString("ERROR_EXIT", Culture)
            End Get
        End Property

        Friend ReadOnly Property LOCAL_DEFAULT_CULTURE As String
            Get
                Return ResourceManager.GetString("LOCAL_DEFAULT_CULTURE", Culture)
            End Get
        End Property

        Friend ReadOnly Property GENERAL_WARNING As String
            Get
                Return ResourceManager.GetString("GENERAL_WARNING", Culture)
            End Get
        End Property

        Friend ReadOnly Property FORM_CAPTION_ERROR As String
            Get
                Return ResourceManager.GetString("FORM_CAPTION_ERROR", Culture)
            End Get
        End Property

        Friend ReadOnly Property fmtStr_ThreadLoopErr As String
            Get
                Return ResourceManager.GetString("fmtStr_ThreadLoopErr", Culture)
            End Get
        End Property

        Friend ReadOnly Property fmtStr_ThreadProgress As String
            Get
                Return ResourceManager.GetString("fmtStr_ThreadProgress", Culture)
            End Get
        End Property

        Friend ReadOnly Property StopScan As Bitmap
            Get
                Return CType(ResourceManager.GetObject("StopScan", Culture), Bitmap)
            End Get
        End Property
    End Module
End Namespace
