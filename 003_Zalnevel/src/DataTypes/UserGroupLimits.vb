Namespace DataTypes
Friend NotInheritable Class UserGroupLimits

#Region "Class Variables"

    ''' <summary>
    ''' Until set, the integer fields are 0 and the description is Nothing.
    ''' </summary>
    Dim _userGroupLimitsId As Integer
    Dim _userGroupTId As Integer
    Dim _module As Integer
    Dim _section As Integer
    Dim _general As Integer
    Dim _specific As Integer
    Dim _LimitDescription As String

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' The parts appear in the order Module, Section, General, Specific. The ids and the
    ''' description are left out.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("{0}.{1}.{2}.{3}", Me.Module, Me.Section, Me.General, Me.Specific)
    End Function

    Friend Property UserGroupLimitsId() As Integer
        Get
            Return Me._userGroupLimitsId
        End Get
        Set(ByVal Value As Integer)
            Me._userGroupLimitsId = Value
        End Set
    End Property
    Friend Property UserGroupTId() As Integer
        Get
            Return Me._userGroupTId
        End Get
        Set(ByVal Value As Integer)
            Me._userGroupTId = Value
        End Set
    End Property
    ''' <summary>
    ''' The name is bracketed because Module is a Visual Basic keyword.
    ''' </summary>
    Friend Property [Module]() As Integer
        Get
            Return Me._module
        End Get
        Set(ByVal Value As Integer)
            Me._module = Value
        End Set
    End Property
    Friend Property Section() As Integer
        Get
            Return Me._section
        End Get
        Set(ByVal Value As Integer)
            Me._section = Value
        End Set
    End Property
    Friend Property General() As Integer
        Get
            Return Me._general
        End Get
        Set(ByVal Value As Integer)
            Me._general = Value
        End Set
    End Property
    Friend Property Specific() As Integer
        Get
            Return Me._specific
        End Get
        Set(ByVal Value As Integer)
            Me._specific = Value
        End Set
    End Property
    ''' <summary>
    ''' When filled by UserGroupLimitsCollection.Load, this is an empty string if the column held
    ''' DBNull, never Nothing.
    ''' </summary>
    Friend Property LimitDescription() As String
        Get
            Return Me._LimitDescription
        End Get
        Set(ByVal Value As String)
            Me._LimitDescription = Value
        End Set
    End Property

#End Region

End Class
End Namespace
