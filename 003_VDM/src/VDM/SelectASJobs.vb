' Lets the user choose which XML job files in the auto-scheduler directory are selected, with the
' space-separated Jobs string as both input and result. Load lists every file path and checks the
' ones already named in Jobs. Closing through Finish writes the checked paths back, so callers set
' Jobs before showing the form and read it afterwards.
Option Compare Text
Imports DevExpress.XtraEditors.CheckedListBoxControl
Imports System.IO
Namespace VDM
Public Class SelectASJobs

 Public Jobs As String

    Private Sub SelectASJobs_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        For Each filename As String In System.IO.Directory.GetFiles(GlobalVars.VDMSettings.AutoSchedulerDirectory, "*.xml")
            Me.LstASJobs.Items.Add(filename)
        Next

        Dim Values As String()
        ' Each token drives one outer pass. Each pass checks at most one still-unchecked item
        ' whose full path appears in Jobs, compared case-insensitively under Option Compare Text.
        Values = Split(Jobs, " ", -1, CompareMethod.Text)
        Dim KlantID As Integer = Values.Count - 1
        Dim NextItem As Integer
        Dim ItemCount As Integer
        For NextItem = 0 To KlantID
            For ItemCount = 0 To Me.LstASJobs.Items.Count - 1
                If InStr(" " & Jobs & " ", " " & Me.LstASJobs.Items(ItemCount).ToString & " ") > 0 AndAlso Me.LstASJobs.Items(ItemCount).CheckState <> CheckState.Checked Then
                    Me.LstASJobs.Items(ItemCount).CheckState = CheckState.Checked
                    Exit For
                End If
            Next
        Next

    End Sub
    Private Blnclosing As Boolean

    Private Sub SelectASJobs_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Only the Finish button sets this, so closing any other way leaves Jobs unchanged.
        ' Checked paths a.xml and b.xml give "a.xml b.xml".
        If Blnclosing = True Then
            Dim strKlantIDs As String = ""
            Dim NextItem As Integer
            For NextItem = 0 To Me.LstASJobs.CheckedItems.Count - 1
                If NextItem = 0 Then
                    strKlantIDs = Me.LstASJobs.CheckedItems(NextItem)
                Else
                    strKlantIDs = strKlantIDs & " " & Me.LstASJobs.CheckedItems(NextItem)
                End If
            Next
            Jobs = strKlantIDs
        End If
    End Sub

    Private Sub BtnFinish_Click(sender As System.Object, e As System.EventArgs) Handles BtnFinish.Click
        Blnclosing = True
        Me.Close()
    End Sub


End Class
End Namespace
