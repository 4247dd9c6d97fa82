''' <summary>
''' LogException shows txt in a message box when no exception is given; otherwise it passes the
''' exception text to LogText, which returns at once, and shows the message plus txt if show is
''' True.
''' </summary>
Module Utils

    Public Sub LogText(msg As String)
        Exit Sub
    End Sub


    Public Sub LogException(Optional ByVal ex As Exception = Nothing, Optional txt As String = "", Optional ByVal show As Boolean = True)
        Dim msg As String

        If (IsNothing(ex)) Then
            MsgBox(txt)
        Else
            msg = ex.ToString
            LogText(msg)

            If (show) Then
                MsgBox(ex.Message + " " + txt)
            End If
        End If
    End Sub

End Module
'>> Ends Module Utils.vb'
