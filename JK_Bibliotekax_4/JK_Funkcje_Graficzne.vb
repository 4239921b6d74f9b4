''' <summary>
''' Gives each button placed directly on the form a flat look while the mouse is over it; buttons
''' inside panels or other containers are not reached.
''' </summary>
Public Module JK_Funkcje_Graficzne

    Public Sub JK_Dodaj_Handler_MouseEnter_Leave(_Form As Form)
        For Each _Control As Control In _Form.Controls
            If TypeOf _Control Is Button Then
                AddHandler _Control.MouseEnter, Sub(sender, e) CType(sender, Button).FlatStyle = FlatStyle.Flat
                AddHandler _Control.MouseLeave, Sub(sender, e) CType(sender, Button).FlatStyle = FlatStyle.Standard
            End If
        Next
    End Sub
End Module
