''' <summary>
''' Records whether the user chose to start. The Start button sets pStart to True and closes the
''' form. Cancel, or any control being removed from the form, sets pStart to False and disposes the
''' form. pStart stays readable by other code in the assembly.
''' </summary>
Public Class F_Excel_ImportFromExcel2



    Friend Property pStart As Boolean = False


#Region "Button"


    Private Sub B_Start_Click(sender As Object, e As EventArgs) Handles B_Start.Click

        pStart = True



        Me.Close()


    End Sub

    Private Sub B_Cancel_Click(sender As Object, e As EventArgs) Handles B_Cancel.Click

        pStart = False

        Me.Dispose()


    End Sub




    Private Sub F_Excel_ImportFromExcel2_ControlRemoved(sender As Object, e As ControlEventArgs) Handles Me.ControlRemoved
        pStart = False
        Me.Dispose()
    End Sub

#End Region

    Private Sub DGV_Layers_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DGV_Layers.CellContentClick

    End Sub
End Class
