''' <summary>
''' Holds one drive's model, interface type and serial number, filled property by property by
''' HardDisk.GetSerial; every field stays Nothing until set.
''' </summary>
Class clsHardDisk
    Dim m_model As String = Nothing
    Dim m_type As String = Nothing
    Dim m_serialNo As String = Nothing

    Property Model() As String
        Get
            Return m_model
        End Get
        Set(ByVal value As String)
            m_model = value
        End Set
    End Property

    Property Type() As String
        Get
            Return m_type
        End Get
        Set(ByVal value As String)
            m_type = value
        End Set
    End Property

    Property SerialNo() As String
        Get
            Return m_serialNo
        End Get
        Set(ByVal value As String)
            ' Set only in the second WMI pass, after Model and Type, and never left Nothing there
            ' because a missing serial becomes None.
            m_serialNo = value
        End Set
    End Property
End Class
