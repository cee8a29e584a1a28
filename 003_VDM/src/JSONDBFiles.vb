''' <summary>
''' Declares property-only classes whose names and nesting mirror the JSON keys of the AWS IAM
''' account authorization details response. GetAccountAuthorizationDetails is the root, holding
''' arrays of users, groups, roles and managed policies. Each of those nests its attached policies,
''' policy documents and statements. No class has behaviour or shared state, so values land in a
''' property only when its name matches the JSON key.
''' </summary>
Module JSONDBFiles

    Public Class UserDetailList
        Property Path As String
        Property UserName As String
        Property UserId As String
        Property Arn As String
        ''' <summary>
        ''' Date is a value type, so if this is never set it stays Date.MinValue rather than
        ''' Nothing.
        ''' </summary>
        Property CreateDate As Date
        ''' <summary>
        ''' The empty parentheses after a property name are an empty parameter list in VB, so this
        ''' is one String array, not an array of arrays; the same holds for every array property
        ''' here.
        ''' </summary>
        Property GroupList() As String()
        Property AttachedManagedPolicies() As AttachedManagedPolicyC()
        ''' <summary>
        ''' Tags is typed as Object, so each element keeps whatever runtime shape it was given and
        ''' callers must inspect it before use.
        ''' </summary>
        Property Tags() As Object()
    End Class

    Public Class AttachedManagedPolicyC
        Property PolicyName As String
        Property PolicyArn As String
    End Class

    Public Class GroupDetailList
        Property Path As String
        Property GroupName As String
        Property GroupId As String
        Property Arn As String
        Property CreateDate As Date
        Property GroupPolicyList As Object()
        Property AttachedManagedPolicies() As AttachedManagedPolicyC()
    End Class

    Public Class PrincipalC
        Property Service As String
    End Class

    Public Class StatementC
        Property Effect As String
        Property Principal As PrincipalC
        ''' <summary>
        ''' Action is a single string here, unlike StatementPC.Action (a String array) and
        ''' Statement.Action (Object), so each trust statement holds only one action.
        ''' </summary>
        Property Action As String
    End Class

    Public Class AssumeRolePolicyDocumentC
        Property Version As String
        Property Statement() As StatementC()
    End Class


    ''' <summary>
    ''' Slimmer role shape used inside instance profiles; RoleDetailList is the full top-level role
    ''' record.
    ''' </summary>
    Public Class RoleC
        Property Path As String
        Property RoleName As String
        Property RoleId As String
        Property Arn As String
        Property CreateDate As Date
        Property AssumeRolePolicyDocument As AssumeRolePolicyDocumentC
    End Class
    Public Class InstanceProfileList
        Property Path As String
        Property InstanceProfileName As String
        Property InstanceProfileId As String
        Property Arn As String
        Property CreateDate As Date
        Property Roles() As RoleC()
    End Class

    Public Class StatementPC
        Property Sid As String
        Property Effect As String
        Property Action() As String()
        Property Resource As String
    End Class

    Public Class PolicyDocumentC
        Property Version As String
        Property Statement() As StatementPC()
    End Class
    Public Class RolePolicyList
        Property PolicyName As String
        Property PolicyDocument As PolicyDocumentC
    End Class

    Public Class RoleLastUsedC
        Property LastUsedDate As Date
        Property Region As String
    End Class
    Public Class RoleDetailList
        Property Path As String
        Property RoleName As String
        Property RoleId As String
        Property Arn As String
        Property CreateDate As Date
        Property AssumeRolePolicyDocument As AssumeRolePolicyDocumentC
        Property InstanceProfileList() As InstanceProfileList()
        Property RolePolicyList() As RolePolicyList()
        Property AttachedManagedPolicies() As AttachedManagedPolicyC()
        Property Tags() As Object()
        ''' <summary>
        ''' As a class-typed property this stays Nothing when no last-use data was set, so check it
        ''' before reading LastUsedDate.
        ''' </summary>
        Property RoleLastUsed As RoleLastUsedC
    End Class
    Public Class StringLike
        Property PassedToService As String
    End Class
    Public Class StringEquals
        Property AWSServiceName As String
        Property ManagedBy As String
        Property cloudwatch As String
        ''' <summary>
        ''' PassedToService is an array here but a single string in StringLike, so each condition
        ''' operator has its own fixed shape.
        ''' </summary>
        Property PassedToService() As String()
    End Class
    Public Class ConditionC
        Property StringLike As StringLike
        Property StringEquals As StringEquals
    End Class
    Public Class Statement
        Property Sid As String
        Property Effect As String
        ''' <summary>
        ''' Action and Resource are Object because IAM policy grammar allows either a single string
        ''' or a list; callers must test the runtime type.
        ''' </summary>
        Property Action As Object
        Property Resource As Object
        Property Condition As ConditionC
    End Class
    Public Class Document
        Property Version As String
        Property Statement() As Statement()
    End Class
    Public Class PolicyVersionList
        Property Document As Document
        Property VersionId As String
        ''' <summary>
        ''' Pair with Policy.DefaultVersionId to pick the active document out of PolicyVersionList.
        ''' </summary>
        Property IsDefaultVersion As Boolean
        Property CreateDate As Date
    End Class

    Public Class Policy
        Property PolicyName As String
        Property PolicyId As String
        Property Arn As String
        Property Path As String
        Property DefaultVersionId As String
        Property AttachmentCount As Integer
        Property PermissionsBoundaryUsageCount As Integer
        Property IsAttachable As Boolean
        Property CreateDate As Date
        Property UpdateDate As Date
        Property PolicyVersionList() As PolicyVersionList()
    End Class

    Public Class GetAccountAuthorizationDetails
        Property UserDetailList() As UserDetailList()
        Property GroupDetailList() As GroupDetailList()
        Property RoleDetailList() As RoleDetailList()
        ''' <summary>
        ''' Managed policies with their version history; the AttachedManagedPolicies entries on
        ''' users, groups and roles refer to these by PolicyArn.
        ''' </summary>
        Property Policies() As Policy()
    End Class

End Module
