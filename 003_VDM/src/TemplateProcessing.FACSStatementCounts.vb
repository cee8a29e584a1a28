' Stores twelve Integer values on the partial FACSStatementClient class, each through a plain
' Get/Set over its own field with an m_ prefix. No property validates, converts or raises
' anything, so a caller reads back exactly the last value written. Properties come in a "Summary"
' form and, for five of them, a matching form without "Summary".
Imports Microsoft.Data.SqlClient
Imports DevExpress.XtraEditors
Imports DevExpress.XtraVerticalGrid.Rows
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraGrid.Views.Base

Partial Module TemplateProcessing

    Partial Public Class FACSStatementClient

        ''' <summary>
        ''' SummaryStatement has no counterpart without "Summary". Its setter assigns unchecked, so
        ''' zero, negative or any other Integer is kept as given.
        ''' </summary>
        Public Property SummaryStatement As Integer
            Get
                Return m_SummaryStatement
            End Get
            Set(value As Integer)
                m_SummaryStatement = value
            End Set
        End Property

        ''' <summary>
        ''' Legal payment, court cost recovered, court cost, COR on direct payment and COR each also
        ''' have a form without "Summary" further down. Each form has its own field, so setting one
        ''' never changes its partner.
        ''' </summary>
        Public Property LegalPaymentSummaryStatement As Integer
            Get
                Return m_LegalPaymentSummaryStatement
            End Get
            Set(value As Integer)
                m_LegalPaymentSummaryStatement = value
            End Set
        End Property

        Public Property CourtCostRecoveredSummaryStatement As Integer
            Get
                Return m_CourtCostRecoveredSummaryStatement
            End Get
            Set(value As Integer)
                m_CourtCostRecoveredSummaryStatement = value
            End Set
        End Property

        Public Property CourtCostSummaryStatement As Integer
            Get
                Return m_CourtCostSummaryStatement
            End Get
            Set(value As Integer)
                m_CourtCostSummaryStatement = value
            End Set
        End Property

        Public Property COROnDirectPaymentSummaryStatement As Integer
            Get
                Return m_COROnDirectPaymentSummaryStatement
            End Get
            Set(value As Integer)
                m_COROnDirectPaymentSummaryStatement = value
            End Set
        End Property

        Public Property CORSummaryStatement As Integer
            Get
                Return m_CORSummaryStatement
            End Get
            Set(value As Integer)
                m_CORSummaryStatement = value
            End Set
        End Property

        ''' <summary>
        ''' NSFSummaryStatement has no partner without "Summary" in this file.
        ''' </summary>
        Public Property NSFSummaryStatement As Integer
            Get
                Return m_NSFSummaryStatement
            End Get
            Set(value As Integer)
                m_NSFSummaryStatement = value
            End Set
        End Property

        ''' <summary>
        ''' The forms without "Summary" start here, in the same order as their summary forms above.
        ''' </summary>
        Public Property LegalPaymentStatement As Integer
            Get
                Return m_LegalPaymentStatement
            End Get
            Set(value As Integer)
                m_LegalPaymentStatement = value
            End Set
        End Property

        Public Property CourtCostRecoveredStatement As Integer
            Get
                Return m_CourtCostRecoveredStatement
            End Get
            Set(value As Integer)
                m_CourtCostRecoveredStatement = value
            End Set
        End Property

        Public Property CourtCostStatement As Integer
            Get
                Return m_CourtCostStatement
            End Get
            Set(value As Integer)
                m_CourtCostStatement = value
            End Set
        End Property

        Public Property COROnDirectPaymentStatement As Integer
            Get
                Return m_COROnDirectPaymentStatement
            End Get
            Set(value As Integer)
                m_COROnDirectPaymentStatement = value
            End Set
        End Property

        ''' <summary>
        ''' Like every property here, the setter only assigns, so no other state changes when it is
        ''' set.
        ''' </summary>
        Public Property CORStatement As Integer
            Get
                Return m_CORStatement
            End Get
            Set(value As Integer)
                m_CORStatement = value
            End Set
        End Property
    End Class
End Module
