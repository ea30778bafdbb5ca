' Exposes a COM-visible class under ProgId W800hs_NET.W800hs that reports zero devices and
' interface version 2. Its I/O and X10 commands do nothing, and its log lines go to hsWritelog.
Imports System.Runtime.InteropServices

#Region "W800hs Class"
<ProgId("W800hs_NET.W800hs")> Public Class W800hs

	Public ReadOnly Property DeviceCount() As Short
        Get
            Return 0
        End Get
    End Property

	Public Function InterfaceVersion() As Short
        Return 2
    End Function

	Public Sub ExecIO(ByVal code As String, ByVal cmd As String, ByVal brightness As Short, ByVal iData1 As Short)

	End Sub

	Public Sub ExecX10(ByVal sDevice As String, ByVal sState As String _
			, Optional ByVal dimval As Short = 0 _
            , Optional ByVal data2 As Short = 0, Optional ByVal wait As Boolean = False)

    End Sub


	Public Sub ShutdownIO()

	End Sub

	Public Sub ConfigIO()

	End Sub

	''' <summary>
	''' Both strings are passed to hsWritelog unchanged.
	''' </summary>
	Public Shadows Sub Writelog(ByVal s1 As String, ByVal s2 As String)

		hsWritelog(s1, s2)

    End Sub

End Class
#End Region
