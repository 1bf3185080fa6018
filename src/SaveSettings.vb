' Stores and retrieves named string settings for the application in the registry, under a
' LocalMachine key built from the assembly's company and product names. Each property maps to one
' value name and delegates to the shared Aio_Registry helper. Getters turn the helper's
' Boolean-keyed result into a (flag, text) tuple. Setters write only the text part and report a
' failed save in a message box, so the caller gets no failure result.
Imports Microsoft.Win32
Public Class SaveSettings
    ''' <summary>
    ''' One helper instance serves every property, so all reads and writes share its behaviour and
    ''' always target the LocalMachine hive.
    ''' </summary>
    Private ReadOnly _Registry As New Aio_Registry
    ''' <summary>
    ''' The company segment is dropped when CompanyName is null or empty. For example, an assembly
    ''' named App1 with no company gives SOFTWARE\App1, while a company Co gives SOFTWARE\Co\App1.
    ''' </summary>
    ReadOnly _DefaultRegPath As String = If(String.IsNullOrEmpty(My.Application.Info.CompanyName), $"SOFTWARE\{My.Application.Info.AssemblyName}", $"SOFTWARE\{My.Application.Info.CompanyName}\{My.Application.Info.AssemblyName}")
    ''' <summary>
    ''' This is the class's default property, so an instance can be indexed directly by value name.
    ''' It returns the first key as the status flag and the first value as the text. An empty result
    ''' would make First throw InvalidOperationException.
    ''' </summary>
    Default Public ReadOnly Property GetSet_Config(regkeyname As String) As (Boolean, String)
        Get
            Dim GetConfig = _Registry.GetFromRegistry(_DefaultRegPath, regkeyname, RegistryHive.LocalMachine)
            Return (GetConfig.Keys.First, GetConfig.Values.First)
        End Get
    End Property
    Public Property GetSet_AllianceIP As (Boolean, String)
        Get
            Dim GetAllianceIP = _Registry.GetFromRegistry(_DefaultRegPath, "Alliance_IP", RegistryHive.LocalMachine)
            Return (GetAllianceIP.Keys.First, GetAllianceIP.Values.First)
        End Get
        Set(value As (Boolean, String))
            Dim savedback = _Registry.SaveToRegistry(_DefaultRegPath, "Alliance_IP", value.Item2, RegistryHive.LocalMachine)
            If savedback.ContainsKey(False) Then MsgBox(savedback.Item(False))
        End Set
    End Property
    Public Property GetSet_RouterIP As (Boolean, String)
        Get
            Dim Getip = _Registry.GetFromRegistry(_DefaultRegPath, "RouterIP", RegistryHive.LocalMachine)
            Return (Getip.Keys.First, Getip.Values.First)
        End Get
        Set(value As (Boolean, String))
            Dim savedback = _Registry.SaveToRegistry(_DefaultRegPath, "RouterIP", value.Item2, RegistryHive.LocalMachine)
            If savedback.ContainsKey(False) Then MsgBox(savedback.Item(False))
        End Set
    End Property
    Public Property GetSet_OnuIP As (Boolean, String)
        Get
            Dim Getip = _Registry.GetFromRegistry(_DefaultRegPath, "OnuIP", RegistryHive.LocalMachine)
            Return (Getip.Keys.First, Getip.Values.First)
        End Get
        Set(value As (Boolean, String))
            Dim savedback = _Registry.SaveToRegistry(_DefaultRegPath, "OnuIP", value.Item2, RegistryHive.LocalMachine)
            If savedback.ContainsKey(False) Then MsgBox(savedback.Item(False))
        End Set
    End Property
    Public Property GetSet_FinalRouterIP As (Boolean, String)
        Get
            Dim Getip = _Registry.GetFromRegistry(_DefaultRegPath, "FinalRouterIP", RegistryHive.LocalMachine)
            Return (Getip.Keys.First, Getip.Values.First)
        End Get
        Set(value As (Boolean, String))
            Dim savedback = _Registry.SaveToRegistry(_DefaultRegPath, "FinalRouterIP", value.Item2, RegistryHive.LocalMachine)
            If savedback.ContainsKey(False) Then MsgBox(savedback.Item(False))
        End Set
    End Property
    Public Property GetSet_ScannedRouterIP As (Boolean, String)
        Get
            Dim Getip = _Registry.GetFromRegistry(_DefaultRegPath, "ScannedRouterIP", RegistryHive.LocalMachine)
            Return (Getip.Keys.First, Getip.Values.First)
        End Get
        Set(value As (Boolean, String))
            Dim savedback = _Registry.SaveToRegistry(_DefaultRegPath, "ScannedRouterIP", value.Item2, RegistryHive.LocalMachine)
            If savedback.ContainsKey(False) Then MsgBox(savedback.Item(False))
        End Set
    End Property
    Public Property GetSet_PingDomainOrIP As (Boolean, String)
        Get
            Dim GetPingTarget = _Registry.GetFromRegistry(_DefaultRegPath, "PingDomainOrIP", RegistryHive.LocalMachine)
            ' A null or empty stored value is replaced by (False, "Value Is Null Or Empty") even
            ' when the helper's flag was True, so callers can treat a blank ping target as a
            ' failure.
            Return If(Not String.IsNullOrEmpty(GetPingTarget.Values.First), (GetPingTarget.Keys.First, GetPingTarget.Values.First), (False, "Value Is Null Or Empty"))
        End Get
        Set(value As (Boolean, String))
            Dim savedback = _Registry.SaveToRegistry(_DefaultRegPath, "PingDomainOrIP", value.Item2, RegistryHive.LocalMachine)
            If savedback.ContainsKey(False) Then MsgBox(savedback.Item(False))
        End Set
    End Property
    Public Property GetSet_LocalIPMACPath As (Boolean, String)
        Get
            Dim GetPath = _Registry.GetFromRegistry(_DefaultRegPath, "LocalIPMACPath", RegistryHive.LocalMachine)
            Return (GetPath.Keys.First, GetPath.Values.First)
        End Get
        Set(value As (Boolean, String))
            Dim savedback = _Registry.SaveToRegistry(_DefaultRegPath, "LocalIPMACPath", value.Item2, RegistryHive.LocalMachine)
            If savedback.ContainsKey(False) Then MsgBox(savedback.Item(False))
        End Set
    End Property
    Public Property GetSet_SeedrUrl As (Boolean, String)
        Get
            ' This getter reuses the default indexer instead of calling the helper directly, so it
            ' behaves the same as indexing the instance with "SeedrUrl".
            Return GetSet_Config("SeedrUrl")
        End Get
        Set(value As (Boolean, String))
            Dim savedback = _Registry.SaveToRegistry(_DefaultRegPath, "SeedrUrl", value.Item2, RegistryHive.LocalMachine)
            If savedback.ContainsKey(False) Then MsgBox(savedback.Item(False))
        End Set
    End Property
    Public Property GetSet_netmaskend As (Boolean, String)
        Get
            ' The value comes back as a string. Any numeric parsing or range checking is left to
            ' the caller.
            Dim GetNetmask = _Registry.GetFromRegistry(_DefaultRegPath, "netmaskend", RegistryHive.LocalMachine)
            Return (GetNetmask.Keys.First, GetNetmask.Values.First)
        End Get
        Set(value As (Boolean, String))
            Dim savedback = _Registry.SaveToRegistry(_DefaultRegPath, "netmaskend", value.Item2, RegistryHive.LocalMachine)
            If savedback.ContainsKey(False) Then MsgBox(savedback.Item(False))
        End Set
    End Property
End Class
