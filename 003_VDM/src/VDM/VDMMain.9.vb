' Saves scheduler appointments for the main ribbon form and tells the scheduler storage which data
' columns hold each appointment field. Both save handlers send the pending changes in the
' appointment table of SchedulerInfo.SchedulerData through SchedulerInfo.AppointmentAdaptor and
' then accept them. StoreAppointments also copies a column value back into each saved
' appointment's Id. SchedulerMapping takes its column names from Language resource strings, so
' those names must match the table that the adaptor fills and updates.
#Region "Imports"
Imports My.Resources
Imports VDM.Domain.Framework
Imports DevExpress.Xpo.Metadata
Imports DevExpress.Xpo.DB
Imports DevExpress.Xpo
Imports DevExpress.Data
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraEditors
Imports DevExpress.Data.Filtering.Helpers
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.Persistent.Base
Imports VDM.BusinessObjects.Classes
Imports System.Dynamic
Imports System.Linq.Dynamic
Imports System.ComponentModel
Imports System.Web.Script.Serialization
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json
Imports VDM.BusinessObjects
Imports DevExpress.Snap.API.Native
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraBars
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.Native
Imports VDM.Domain.Helper
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Drawing.Imaging
Imports DevExpress.Utils.Extensions
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors.ViewInfo
Imports System.Windows
Imports VDM.BusinessObjects.Classes.TemplateSetting
Imports My
Imports VDM.Domain.Services
Imports NAudio.Wave
Imports CrystalDecisions.CrossTab
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.Model
Imports DevExpress.ExpressApp.DC
Imports System.ServiceProcess
Imports DevExpress.XtraReports
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.DXTemplate.DXScript.Compiler
Imports DevExpress.DXperience.Demos
Imports VDM.BusinessObjects.Sms
Imports DevExpress.XtraEditors.Filtering.Templates
Imports DevExpress.XtraScheduler.Forms
Imports DevExpress.XtraScheduler.Drawing
Imports DevExpress.Utils
Imports DevExpress.Utils.Menu

#End Region

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Declare"
#Region "Variable Platform"

#End Region


#End Region

    ''' <summary>
    ''' Returning False turns off advanced title painting for this ribbon form.
    ''' </summary>
    Protected Overrides ReadOnly Property SupportAdvancedTitlePainting As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Saves the whole appointment table, not just the appointments in e.Objects, so any other
    ''' pending row changes are written in the same call.
    ''' </summary>
    Private Sub StoreAppointments(sender As Object, e As PersistentObjectsEventArgs)
        Dim result As Integer = SchedulerInfo.AppointmentAdaptor.Update(SchedulerInfo.SchedulerData.Tables(Language.appointment))
        ' Accepting changes after the save marks the rows as unchanged, so a later Update does not
        ' send them again.
        SchedulerInfo.SchedulerData.AcceptChanges()
        ' Expects e.Objects to be an AppointmentBaseCollection. TryCast gives Nothing for any
        ' other type, and the loop would then have no collection to walk.
        Dim apoolection As DevExpress.XtraScheduler.AppointmentBaseCollection = TryCast(e.Objects, AppointmentBaseCollection)
        For Each p As Appointment In apoolection
            ' Each appointment must be backed by a DataRowView in SchedulerDataStorage1, because
            ' the next line reads a column from that row.
            Dim row As DataRowView = TryCast(p.GetSourceObject(SchedulerDataStorage1), DataRowView)
            ' Copies the value of the column named by Language.clmR2000, as it stands after the
            ' save, into the storage's Id for this appointment. This keeps the storage's Ids in
            ' step with the saved rows.
            SchedulerDataStorage1.SetAppointmentId(p, row.Row(Language.clmR2000))
        Next
    End Sub

    ''' <summary>
    ''' Deletions get no Id sync. Only the table's pending changes are sent and accepted, which
    ''' matches the first two steps of StoreAppointments.
    ''' </summary>
    Private Sub SchedulerDataStorage1_AppointmentsDeleted(sender As Object, e As PersistentObjectsEventArgs)
        Dim result As Integer = SchedulerInfo.AppointmentAdaptor.Update(SchedulerInfo.SchedulerData.Tables(Language.appointment))
        SchedulerInfo.SchedulerData.AcceptChanges()
    End Sub

    Private Sub SchedulerMapping()
        ' Each standard appointment property is bound to the data column whose name Language
        ' supplies. Renaming a column therefore means changing the resource string, not this code.
        With SchedulerDataStorage1.Appointments.Mappings
            .AllDay = Language.Allday
            .Description = Language.rbn_Description
            .End = Language.EndDate
            .Label = Language.clmR2003
            .Location = Language.LocationColumnName
            .RecurrenceInfo = Language.RecurrenceInfoColumnName
            .ReminderInfo = Language.ReminderInfoColumnName
            .Start = Language.clmR2001
            .Status = Language.clmR2004
            .Subject = Language.Statement
            .Type = Language.Typename
            .ResourceId = Language.ResourceId
        End With

        ' Each custom field pairs a field name, given as the first argument, with a data column,
        ' given as the second. Both names come from Language and must exist in the appointment
        ' table.
        SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping(Language.Colorid, Language.clmR2005))
        Dim index As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping(Language.ContentName, Language.clmR2006))
        Dim index1 As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping(Language.ResourceId2, Language.clmR2007))
        SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping(Language.ResourceId1, Language.clmR2008))
        Dim index2 As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping(Language.clmR2009, Language.clmR2010))
        Dim index3 As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping(Language.WorkNoteRemindString, Language.clmR2011))
        Dim index4 As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping(Language.clmR2012, Language.clmR2013))
        Dim index5 As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping(Language.clmR2014, Language.clmR2015))
        Dim index6 As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping(Language.clmR2016, Language.clmR2017))
    End Sub
End Class

End Namespace
