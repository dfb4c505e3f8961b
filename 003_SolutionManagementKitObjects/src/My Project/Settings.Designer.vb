Namespace My
    ''' <summary>
    ''' The values of Settings.settings, read through My.Settings.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("22")> _
        Public ReadOnly Property VALMEDEX_ExplorerImages1() As Integer
            Get
                Return CType(Me("VALMEDEX_ExplorerImages1"), Integer)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("01:Server;02:Session ID;03:Product Name;04:Server Version;05:Server Edition;06:DataBases;07:Assemblies;08:Traces;09:CreatedTimestamp;10:LastSchemaUpdate;11:Minutes Up")> _
        Public ReadOnly Property VALMEDEX_Server_PropertyPage_Columns() As String
            Get
                Return CType(Me("VALMEDEX_Server_PropertyPage_Columns"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("01:ID;02:Description;03:CreatedTimestamp;04:LastSchemaUpdate;05:LastProcessed;06:State;07:EstimatedRows;08:EstimatedSize;09:Size Unit;10:Type;11:ProcessingMode;12:StorageMode;13:RemoteDataSourceID;14:DataSourceID;15:StorageLocation;16:AggregationDesignID;17:AggregationPrefix;18:ProcessingPriority")> _
        Public ReadOnly Property VALMEDEX_Partition_PropertyPage_Columns() As String
            Get
                Return CType(Me("VALMEDEX_Partition_PropertyPage_Columns"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("01:User Name;02:Sessions")> _
        Public ReadOnly Property SSAS_Server_Activities_Users_1_PropertyPage_Columns() As String
            Get
                Return CType(Me("SSAS_Server_Activities_Users_1_PropertyPage_Columns"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("01:Connection ID;02:Elapsed Time (ms);03:CPU Time (ms);04:Last Command CPU Time (ms);05:Last Command;06:Current Database;07:Memory;08:Command Count;09:Status")> _
        Public ReadOnly Property SSAS_Server_Activities_Users_2_PropertyPage_Columns() As String
            Get
                Return CType(Me("SSAS_Server_Activities_Users_2_PropertyPage_Columns"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.Solution_Management_Kit_Objects.My.MySettings
            Get
                Return Global.Solution_Management_Kit_Objects.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
