' Holds a fixed list of lowercase ".js" file names, filled when each instance is constructed, and
' exposes it through one read/write property. The property hands out and accepts the list object
' itself, so every caller sharing an instance sees the same contents.
Namespace VDM
Public Class ReservedExecutionFiles
    ''' <summary>
    ''' The list is built per instance by the collection initializer, so two instances start with
    ''' equal but separate lists, and edits to one do not reach the other. Every entry is lowercase
    ''' and ends in ".js". List(Of String).Contains compares with the default ordinal,
    ''' case-sensitive string equality, so a caller checking a name such as "Bank.JS" will not match
    ''' unless it lowercases the name first. Order is kept as written, which matters only to callers
    ''' that use IndexOf or iterate.
    ''' </summary>
    Private reservedWordsValue As List(Of String) = New List(Of String) _
    From {"controller.js", "activation.js", "actualactivationtype.js",
          "addedcoloalhr.js", "addedcoloalhrdim.js", "addedordperosn.js",
          "addemevehcl.js", "addemevehco.js", "approvalevent.js",
          "approvalprocess.js", "attachlencl.js", "attachlenco.js",
          "attachmanif.js", "ayersstation.js", "bank.js",
          "bankstatment.js", "bankstatementdetail.js", "batchpay.js", "batchtdispo.js",
          "bd_mimp.js", "bd_mimpcr.js", "bd_mimpdr.js", "bd_mimpln.js",
          "bdcalendar.js", "bxsalesmaintenance.js",
          "carbool.js", "cargotr.js",
          "carmanif.js", "carmanifair.js", "carmanifsea.js", "carofreq.js",
          "cars.js", "categcode.js", "categdriv.js", "categoty.js", "cenmanif.js",
          "cfrp.js", "chat.js", "checkdigits.js",
          "chkbnkseqrc.js", "chklimtbrnch.js", "clrtption.js",
          "clrtrfhir.js", "cmbooking.js", "cmotnors.js", "collector.js",
          "comusrgrp.js", "conlogaccig.js", "contr.js", "countercst.js",
          "coverlimt.js", "cstcnsgndbm_ln.js", "cstcnsgndie.js",
          "cstcnsgndie_ln.js", "cstydeclrtion.js", "ctbmcentr.js", "ctracttyp.js",
          "ctrajopr.js", "ctralocl.js", "ctranmyn.js", "ctrjvar.js",
          "ctrllogisa.js", "ctrlminim.js", "ctrlsfrit.js", "ctrltypevalu.js",
          "ctrluploadsfrit.js", "ctrmbse.js", "ctrmetschma.js",
          "ctrsgmtbrnch.js", "ctrstcnmels.js", "ctrstcrne.js", "ctrstyrtti.js", "ctrtrf.js",
          "ctrygrantee.js", "custinfoviewid.js",
          "customervehcls.js", "customervehclo.js",
          "customervehclt.js", "customerveso.js",
          "customervesoa.js", "customervesoc.js",
          "customervesoh.js", "customervesoh_br.js",
          "customervesoh_dt.js", "customervesoq.js",
          "customervesoql.js", "customervesosoa.js",
          "customervesosoc.js", "customervesosoh.js", "customervesosoh_br.js",
          "customervesosoh_dt.js", "customervesosoq.js",
          "customervesosoql.js",
          "cycleofq.js", "dmc.js", "doacalclntn.js", "doaletterctget.js",
          "docmentries.js", "driversc.js",
          "dru.js", "duragrmnt.js", "elicntrgto.js", "embasssy.js",
          "embasssyhstryofcargo.js", "embasssyofcargo.js", "embasssyroducar.js",
          "employe.js", "engneringcarsc.js", "engneringcarso.js", "engneringcarst.js",
          "exptcmttrsp.js", "exptcmttrspln.js", "exptcostclc.js", "exptcostclcln.js",
          "extronsrmks_no.js", "extronsrmks_on.js", "eztrc.js", "getrcntry.js",
          "gnamnfstrpt.js", "gnrogtrp.js",
          "customervesosoh_dt.js", "customervesosoq.js",
          "customervesosoql.js",
          "cycleofq.js", "dmc.js", "doacalclntn.js", "doaletterctget.js",
          "docmentries.js", "driversc.js",
          "dru.js", "duragrmnt.js", "elicntrgto.js", "embasssy.js",
          "embasssyhstryofcargo.js", "embasssyofcargo.js", "embasssyroducar.js",
          "employe.js", "engneringcarsc.js", "engneringcarso.js", "engneringcarst.js",
          "exptcmttrsp.js", "exptcmttrspln.js", "exptcostclc.js", "exptcostclcln.js",
          "extronsrmks_no.js", "extronsrmks_on.js", "eztrc.js", "getrcntry.js",
          "gnamnfstrpt.js", "gnrogtrp.js",
          "gnrotrpacc.js", "goodauth.js",
          "goodautht.js", "goodlimt.js", "goodmuvlnth.js", "goodmuvlth.js",
          "goodoccupanydims.js",
          "goodowner.js", "goodpackgtrevpacmtrl.js", "goodsave.js",
          "goodssks.js", "goodsubcat.js", "goodsubst.js", "goodsubstz.js",
          "goodsubtyp.js", "goodtypzsubst.js", "goodudg.js", "http.js",
          "hstryamen.js", "hstrycrctr.js", "hstryenddsptcmec.js", "hstrycntng.js",
          "hstryembhol.js", "hstrygrndbankactivit.js",
          "hstryincomdocpaym.js", "hstryoperatio.js", "hstrypaymp.js",
          "hstrypython.js", "hstrysnalcycl.js", "hstrytransportatio.js"}

    ''' <summary>
    ''' Callers can read, mutate or replace the whole list; no copying or validation happens in
    ''' either accessor.
    ''' </summary>
    Public Property ReservedWords As List(Of String)
        Get
            ' The stored reference is returned directly, so Add, Remove or Clear on the result
            ' changes this instance's list for every other reader too.
            Return reservedWordsValue
        End Get
        Set(value As List(Of String))
            ' Swaps in the caller's list object without copying it, so later changes the caller
            ' makes to that object show up here. Assigning Nothing is accepted, and later reads
            ' then return Nothing.
            reservedWordsValue = value
        End Set
    End Property
End Class
End Namespace
