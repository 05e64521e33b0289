Imports System.Net.NetworkInformation
Imports System.Management
''' <summary>
''' One snapshot taken at construction. Fill reads WMI, then the constructor turns each reading into
''' a MachineAttribute in Attributes and flags those at or below their threshold. Serializable, with
''' nested classes marked too, so the whole snapshot can be serialized.
''' </summary>
<Serializable()> _
Public Class MachineInformation
    ''' <summary>
    ''' Field initializers, including OS, CPU, the collections and UseWMITimeout, run before this
    ''' body, so Fill can populate them. Each section below has its own empty Catch, so a failing
    ''' source keeps its defaults without stopping the rest.
    ''' </summary>
    Sub New()
        Try
            Call Fill()
        Catch ex As Exception
        End Try

        Dim Cnt As Long
        Cnt = 0
        Try
            If OS.WMIOSVersion <> "" Then
                Dim WMIOSInterpreted As String
                WMIOSInterpreted = OS.WMIOSVersion
                ' Trademark marks are removed from the WMI caption before the architecture and the
                ' Environment version string are appended.
                WMIOSInterpreted = WMIOSInterpreted.Replace("(R)", "")
                WMIOSInterpreted = WMIOSInterpreted.Replace("®", "")
                WMIOSInterpreted = WMIOSInterpreted.Replace("™", "")
                OS.OSVersionBestInterpreted = WMIOSInterpreted
                If OS.WMIOSArchitecture <> "" Then
                    OS.OSVersionBestInterpreted = OS.OSVersionBestInterpreted & " " & OS.WMIOSArchitecture
                End If
                OS.OSVersionBestInterpreted = OS.OSVersionBestInterpreted & " " & OS.VersionServicePackString
            Else
                ' An empty caption means the WMI OS query gave nothing, so the Environment-based
                ' text built in clsOS is used.
                OS.OSVersionBestInterpreted = OS.OSVersionInterpretedFull
            End If
        Catch ex As Exception
        End Try

        '-----------------Fill Attributes()
        'Processors
        Try
            Dim CntProcessor As Long
            CntProcessor = CPU.Processors.Count
            Dim TotalUtilized As Long
            TotalUtilized = 0
            For Each myProcessor As Processor In CPU.Processors
                TotalUtilized = TotalUtilized + myProcessor.PercentUtilized
            Next
            If CntProcessor > 0 Then
                ' Averages LoadPercentage over the Win32_Processor instances, e.g. 10 and 25 give
                ' 17.5, stored as 18. With no instances the defaults of 0 utilized and 100
                ' available stay, so CPU is not flagged then.
                CPU.PercentUtilized = TotalUtilized / CntProcessor
                CPU.PercentAvailable = 100 - CPU.PercentUtilized
            End If
            Dim Attribute As MachineAttribute
            Attribute = New MachineAttribute()
            Attribute.ID = "CPU"
            Attribute.UniqueID = "CPU"
            Attribute.Better = "-"
            Attribute.Description = "CPU Available"
            Attribute.DescriptionLong = "Summary of CPU available for all processors." & vbCrLf & vbCrLf
            Cnt = 0
            For Each myProcessor As Processor In CPU.Processors
                Attribute.DescriptionLong = Attribute.DescriptionLong & myProcessor.ToStringPlain()
            Next
            Attribute.FlagPerformance = True
            Attribute.Threshold = 0
            Attribute.Value = CPU.PercentAvailable
            Attribute.RawWord1 = Attribute.Value
            Me.Attributes.Add(Attribute)
        Catch ex As Exception
        End Try
        'Memory
        Try
            Dim Attribute As MachineAttribute
            Attribute = New MachineAttribute()
            Attribute.ID = "RAM"
            Attribute.UniqueID = "RAM"
            Attribute.Better = "-"
            Attribute.Description = "RAM Available"
            Attribute.DescriptionLong = Me.Memory.ToStringPlain()
            Attribute.FlagPerformance = True
            Attribute.Threshold = 0
            Attribute.Value = Me.Memory.PercentAvailable
            Attribute.RawWord1 = Attribute.Value
            Me.Attributes.Add(Attribute)
        Catch ex As Exception
        End Try

        'Thermal Sensors
        Cnt = 0
        For Each MyZone As ThermalZone In ThermalZones
            Try
                ' Counted before any step that can fail, so a zone dropped by the Catch still uses
                ' a number and TEMP IDs can have gaps.
                Cnt += 1
                Dim TripPoint As Long
                TripPoint = 0
                ' The critical trip point is preferred as the 100% mark, and the passive one is
                ' used only when no critical point above 0 is reported. With neither, the zone
                ' keeps PercentAvailable 100.
                If MyZone.CriticalTripPoint > 0 Then
                    TripPoint = MyZone.CriticalTripPoint
                ElseIf MyZone.PassiveTripPoint > 0 Then
                    TripPoint = MyZone.PassiveTripPoint
                End If
                If TripPoint > 0 Then
                    ' This is the percent of the trip point reached, e.g. 45 against a critical
                    ' point of 90 gives 50 utilized and 50 available. The / yields a Double that
                    ' is rounded when stored in the Long.
                    MyZone.PercentUtilized = CLng(MyZone.CurrentTemperature * 100) / TripPoint
                    MyZone.PercentAvailable = 100 - MyZone.PercentUtilized
                End If
                Dim Attribute As MachineAttribute
                Attribute = New MachineAttribute()
                Attribute.ID = "TEMP" & CStr(Cnt)
                ' UniqueID comes from the WMI instance name, so unlike ID it does not depend on
                ' enumeration order.
                Attribute.UniqueID = "TEMP " & MyZone.InstanceName
                Attribute.Better = "-"
                Attribute.Description = "Thermal"
                Attribute.DescriptionLong = MyZone.ToStringPlain()
                Attribute.FlagPerformance = True
                Attribute.CriticalAttribute = True
                If MyZone.PassiveTripPoint > 0 Then
                    If TripPoint > 0 Then
                        ' The threshold is the share left once the zone reaches its passive point.
                        ' For example, passive 80 and critical 100 give 20, so the zone is flagged
                        ' from 80 degrees up. When only a passive point exists it is itself the
                        ' trip point and the threshold comes out 0. A passive point above the
                        ' critical one gives a negative value that a Byte cannot hold, and the
                        ' outer Catch then drops the zone.
                        Attribute.Threshold = 100 - ((MyZone.PassiveTripPoint * 100) / TripPoint)
                    Else
                        Attribute.Threshold = 0
                    End If
                Else
                    Attribute.Threshold = 0
                End If
                Try
                    ' Value is a Byte, so a zone hotter than its trip point gives a negative
                    ' PercentAvailable and this assignment throws OverflowException. The Catch
                    ' leaves Value at 0, which is at or below any threshold, so the zone is
                    ' flagged.
                    Attribute.Value = MyZone.PercentAvailable
                Catch ex As Exception
                End Try

                Try
                    Attribute.RawWord1 = MyZone.CurrentTemperature
                Catch ex As Exception
                End Try

                Try
                    Attribute.RawWord2 = MyZone.PassiveTripPoint
                Catch ex As Exception
                End Try

                Try
                    Attribute.RawWord3 = MyZone.CriticalTripPoint
                Catch ex As Exception
                End Try

                Me.Attributes.Add(Attribute)
            Catch ex As Exception
            End Try
        Next

        'Fans
        Cnt = 0
        For Each MyFan As clsFan In Me.Fans
            Try
                Cnt += 1
                Dim Attribute As MachineAttribute
                Attribute = New MachineAttribute()
                Attribute.ID = "FAN" & CStr(Cnt)
                Attribute.UniqueID = "FAN " & MyFan.Name
                Attribute.Better = ""
                Attribute.Description = MyFan.Name
                Attribute.DescriptionLong = MyFan.ToStringPlain()
                Attribute.FlagPerformance = True
                Attribute.CriticalAttribute = True
                ' The Win32_Fan status is compared without regard to case, and only "OK" scores
                ' 100. Anything else scores 0 and is flagged, since Threshold is 0. A null Status
                ' makes ToUpper throw, and the fan gets no attribute.
                If MyFan.Status.ToUpper() = "OK" Then
                    Attribute.Value = 100
                Else
                    Attribute.Value = 0
                End If
                Attribute.Threshold = 0
                Attribute.RawWord1 = Attribute.Value
                Attribute.RawWord2 = 0
                Attribute.RawWord3 = 0
                Me.Attributes.Add(Attribute)
            Catch ex As Exception
            End Try
        Next

        'Ping Adapters
        Try
            Cnt = 0
            Dim NetworkInterfaces() As NetworkInterface
            NetworkInterfaces = NetworkInterface.GetAllNetworkInterfaces()
            ' Only adapters whose status text is "Connected" (NetConnectionStatus 2) are pinged
            ' here and measured below.
            For Each MyAdapter As NetworkAdapter In Me.NetworkAdapters
                Try
                    If MyAdapter.ConnectionStatus.ToUpper() = "CONNECTED" Then
                        Dim Pinged As Boolean = False
                        Dim PingSucceeded As Boolean = False
                        Dim GatewayAddress As String
                        GatewayAddress = ""
                        For Each MyNetworkInterface As NetworkInterface In NetworkInterfaces
                            ' Reset for every interface, so after the loop the address is
                            ' non-empty only when the loop left through the Exit For that follows
                            ' a ping. Otherwise no PING attribute is made.
                            GatewayAddress = ""
                            ' NetConnectionID, stored as InstanceName, is matched against
                            ' NetworkInterface.Name without regard to case.
                            If MyNetworkInterface.Name.ToUpper() = MyAdapter.InstanceName.ToUpper() Then
                                Dim IPProp As IPInterfaceProperties
                                IPProp = MyNetworkInterface.GetIPProperties()
                                Dim GatewayAddressInfo As GatewayIPAddressInformationCollection
                                GatewayAddressInfo = IPProp.GatewayAddresses
                                If GatewayAddressInfo.Count > 0 Then
                                    For Each Gateway As GatewayIPAddressInformation In GatewayAddressInfo
                                        GatewayAddress = Gateway.Address.ToString()
                                        ' Keeps only hex digits, '.', ':' and '%', so IPv4 and
                                        ' IPv6 text, including a zone suffix such as fe80::1%12,
                                        ' passes through. An empty result skips that gateway.
                                        GatewayAddress = OnlyIPAddressChars(GatewayAddress)
                                        If GatewayAddress <> "" Then
                                            Pinged = True
                                            Try
                                                ' Only the first usable gateway of an adapter is
                                                ' pinged, with a 5000 ms timeout that matches the "5
                                                ' seconds" in the descriptions.
                                                PingSucceeded = My.Computer.Network.Ping(GatewayAddress, 5000)
                                            Catch ex As Exception
                                            End Try
                                            Exit For
                                        End If
                                    Next
                                    If Pinged Then
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                        If Pinged And GatewayAddress <> "" Then
                            ' My.Computer.Network.Ping returns True when the gateway replied. This
                            ' Not branch is the failed ping, scored 0.
                            If Not PingSucceeded Then
                                Cnt += 1
                                Dim Attribute As MachineAttribute
                                Attribute = New MachineAttribute()
                                Attribute.ID = "PING" & CStr(Cnt)
                                Attribute.UniqueID = "PING ADAPTER " & MyAdapter.InstanceName
                                Attribute.Better = ""
                                Attribute.Description = MyAdapter.InstanceName
                                Attribute.DescriptionLong = "The connected adapter " & MyAdapter.InstanceName & ", failed to ping its gateway address of " & GatewayAddress & " within 5 seconds."
                                Attribute.FlagPerformance = True
                                Attribute.Threshold = 0
                                Attribute.Value = 0
                                Attribute.RawWord1 = Attribute.Value
                                Me.Attributes.Add(Attribute)
                            Else
                                Cnt += 1
                                Dim Attribute As MachineAttribute
                                Attribute = New MachineAttribute()
                                Attribute.ID = "PING" & CStr(Cnt)
                                Attribute.UniqueID = "PING ADAPTER " & MyAdapter.InstanceName
                                Attribute.Better = ""
                                Attribute.Description = MyAdapter.InstanceName
                                Attribute.DescriptionLong = "The connected adapter " & MyAdapter.InstanceName & ", pinged its gateway address of " & GatewayAddress & " within 5 seconds."
                                Attribute.FlagPerformance = True
                                Attribute.Threshold = 0
                                Attribute.Value = 100
                                Attribute.RawWord1 = Attribute.Value
                                Me.Attributes.Add(Attribute)
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
            ' This is the number of PING attributes made by this snapshot. Unlike the other
            ' counters it advances only when an attribute is added, so PING IDs have no gaps.
            Me.LastPingCntUsed = Cnt
        Catch ex As Exception
        End Try

        'Network Cards
        Cnt = 0
        For Each myAdapter As NetworkAdapter In NetworkAdapters
            Try
                If myAdapter.ConnectionStatus.ToUpper() = "CONNECTED" Then
                    ' Counted before the attribute is built, so an adapter dropped by the Catch
                    ' leaves a gap in the NET numbering.
                    Cnt += 1
                    Dim BestBandwidth As UInt64 = 0
                    ' The perf counter's CurrentBandwidth is preferred, and the WMI adapter Speed
                    ' is the fallback.
                    If myAdapter.CurrentBandwidth > 0 Then
                        BestBandwidth = myAdapter.CurrentBandwidth
                    ElseIf myAdapter.Speed > 0 Then
                        BestBandwidth = myAdapter.Speed
                    End If
                    If BestBandwidth > 0 Then
                        Dim BitsUsedPerSec As UInt64
                        ' Bytes per second times 8 is compared with a bandwidth in bits per
                        ' second. For example, 1,250,000 B/s against 100,000,000 gives 10 utilized
                        ' and 90 available. Traffic above the bandwidth makes PercentAvailable
                        ' negative, the Byte Value assignment throws, and the adapter gets no NET
                        ' attribute.
                        BitsUsedPerSec = (myAdapter.BytesReceivedPerSec + myAdapter.BytesSentPerSec) * 8
                        myAdapter.PercentUtilized = CLng((BitsUsedPerSec * 100) / BestBandwidth)
                        myAdapter.PercentAvailable = 100 - myAdapter.PercentUtilized
                    End If
                    Dim Attribute As MachineAttribute
                    Attribute = New MachineAttribute()
                    Attribute.ID = "NET" & CStr(Cnt)
                    Attribute.UniqueID = "NET " & myAdapter.InstanceName
                    Attribute.Better = "-"
                    Attribute.Description = myAdapter.InstanceName
                    Attribute.DescriptionLong = myAdapter.ToStringPlain()
                    Attribute.FlagPerformance = True
                    Attribute.Threshold = 0
                    Attribute.Value = myAdapter.PercentAvailable
                    Attribute.RawWord1 = Attribute.Value
                    Me.Attributes.Add(Attribute)
                End If
            Catch ex As Exception
            End Try
        Next
        Dim MyAttrib As MachineAttribute
        For Each MyAttrib In Me.Attributes
            ' Every attribute at or below its threshold becomes an advisory. With Threshold 0 only
            ' a Value of exactly 0 is flagged, e.g. a fully loaded CPU, a fan not "OK" or a failed
            ' ping. A Value that was never set stays 0 and is flagged too.
            If MyAttrib.Value <= MyAttrib.Threshold Then
                MyAttrib.Failure = True
                MyAttrib.FailureTypeAdvisory = True
                MyAttrib.Status = "Advisory"
            End If
        Next
    End Sub

    Private Sub Fill()
        Dim query As ManagementObjectSearcher
        Dim queryCollection As ManagementObjectCollection
        Try
            query = New ManagementObjectSearcher("\root\cimv2", "SELECT * FROM Win32_Processor")
            ' Fill is called only from the constructor, so only the initializer value of
            ' UseWMITimeout applies here.
            If UseWMITimeout Then
                ' A timeout during enumeration throws, and the Catch ends this query while keeping
                ' the items already added.
                query.Options.Timeout = New System.TimeSpan(0, 0, 15)
                query.Options.ReturnImmediately = True
            End If
            queryCollection = query.Get()
            For Each m As ManagementObject In queryCollection
                Dim myProcessor As Processor
                myProcessor = New Processor()
                Try
                    myProcessor.ProcessorID = CStr(m("ProcessorId"))
                Catch ex As Exception

                End Try
                Try
                    myProcessor.NumberOfCores = Long.Parse(CStr(m("NumberOfCores")))
                Catch ex As Exception

                End Try
                Try
                    myProcessor.MaxClockSpeed = Long.Parse(CStr(m("MaxClockSpeed")))
                Catch ex As Exception

                End Try
                Try
                    myProcessor.CurrentClockSpeed = Long.Parse(CStr(m("CurrentClockSpeed")))
                Catch ex As Exception

                End Try
                Try
                    myProcessor.NumberOfLogicalProcessors = Long.Parse(CStr(m("NumberOfLogicalProcessors")))
                Catch ex As Exception

                End Try
                Try
                    ' A null LoadPercentage makes the parse throw, and the processor keeps 0
                    ' utilized and 100 available.
                    myProcessor.PercentUtilized = Long.Parse(CStr(m("LoadPercentage")))
                    myProcessor.PercentAvailable = 100 - myProcessor.PercentUtilized
                Catch ex As Exception

                End Try
                Dim ArchitectureID As Long
                ArchitectureID = -1
                Try
                    ArchitectureID = Long.Parse(CStr(m("Architecture")))
                Catch ex As Exception

                End Try
                ' These are Win32_Processor Architecture codes. Any other code, or -1 from a
                ' failed parse, keeps the default "unknown".
                Select Case ArchitectureID
                    Case 0
                        myProcessor.Architecture = "x86"
                    Case 1
                        myProcessor.Architecture = "MIPS"
                    Case 2
                        myProcessor.Architecture = "Alpha"
                    Case 3
                        myProcessor.Architecture = "PowerPC"
                    Case 6
                        myProcessor.Architecture = "Intel Itanium Processor Family (IPF)"
                    Case 9
                        myProcessor.Architecture = "x64"
                End Select
                Me.CPU.Processors.Add(myProcessor)
            Next
        Catch ex As Exception
        End Try

        'Thermals
        Try
            query = New ManagementObjectSearcher("\root\WMI", "SELECT * FROM MSAcpi_ThermalZoneTemperature")
            If UseWMITimeout Then
                query.Options.Timeout = New System.TimeSpan(0, 0, 15)
                query.Options.ReturnImmediately = True
            End If
            queryCollection = query.Get()
            For Each m As ManagementObject In queryCollection
                Dim MyThermalZone As ThermalZone
                MyThermalZone = New ThermalZone()
                Try
                    MyThermalZone.InstanceName = CStr(m("InstanceName"))
                Catch ex As Exception

                End Try
                Try
                    ' MSAcpi_ThermalZoneTemperature reports tenths of a kelvin. Subtracting 2732
                    ' and dividing by 10 gives degrees Celsius, e.g. 3182 becomes 45. A missing
                    ' property leaves 0, while a raw 0 becomes -273, which the trip-point checks
                    ' treat as absent.
                    MyThermalZone.CurrentTemperature = (Long.Parse(CStr(m("CurrentTemperature"))) - 2732) / 10
                Catch ex As Exception

                End Try
                Try
                    MyThermalZone.CriticalTripPoint = (Long.Parse(CStr(m("CriticalTripPoint"))) - 2732) / 10
                Catch ex As Exception

                End Try
                Try
                    MyThermalZone.PassiveTripPoint = (Long.Parse(CStr(m("PassiveTripPoint"))) - 2732) / 10
                Catch ex As Exception

                End Try
                Me.ThermalZones.Add(MyThermalZone)
            Next
        Catch ex As Exception

        End Try

        'Operating System
        Try
            query = New ManagementObjectSearcher("\root\CIMV2", "SELECT * FROM Win32_OperatingSystem")
            If UseWMITimeout Then
                query.Options.Timeout = New System.TimeSpan(0, 0, 15)
                query.Options.ReturnImmediately = True
            End If
            queryCollection = query.Get()
            For Each m As ManagementObject In queryCollection
                Try
                    ' Both properties are in kilobytes. The percentage is computed before
                    ' converting to MB so it keeps full precision, e.g. 8,388,608 KB total and
                    ' 2,097,152 free give 75 utilized and 25 available, then 8192 and 2048 MB.
                    Me.Memory.FreePhysicalMemory = CULng(m("FreePhysicalMemory"))
                    Me.Memory.TotalPhysicalMemory = CULng(m("TotalVisibleMemorySize"))
                    If Me.Memory.TotalPhysicalMemory > 0 Then
                        Me.Memory.PercentUtilized = CLng(((Me.Memory.TotalPhysicalMemory - Me.Memory.FreePhysicalMemory) * 100) / Me.Memory.TotalPhysicalMemory)
                        Me.Memory.PercentAvailable = 100 - Me.Memory.PercentUtilized
                    End If
                    ' From here clsMemory holds MB, matching the labels in its ToStringPlain.
                    Me.Memory.FreePhysicalMemory = CULng(Me.Memory.FreePhysicalMemory / 1024)
                    Me.Memory.TotalPhysicalMemory = CULng(Me.Memory.TotalPhysicalMemory / 1024)
                    ' Concatenating with "" turns a null property into an empty string, so Trim
                    ' has a string to work on.
                    Me.OS.WMIOSVersion = ("" & m("Caption")).trim()
                    Me.OS.WMIOSArchitecture = ("" & m("OSArchitecture")).trim()
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try

        'Fans
        Try
            query = New ManagementObjectSearcher("\root\CIMV2", "SELECT * FROM Win32_Fan")
            If UseWMITimeout Then
                query.Options.Timeout = New System.TimeSpan(0, 0, 15)
                query.Options.ReturnImmediately = True
            End If
            queryCollection = query.Get()
            For Each m As ManagementObject In queryCollection
                Try
                    Dim MyFan As clsFan
                    MyFan = New clsFan
                    MyFan.Name = CStr(m("Name"))
                    MyFan.Status = CStr(m("Status"))
                    Me.Fans.Add(MyFan)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try

        'NetworkInfo
        Try
            query = New ManagementObjectSearcher("\root\CIMV2", "SELECT * FROM Win32_NetworkAdapter")
            If UseWMITimeout Then
                query.Options.Timeout = New System.TimeSpan(0, 0, 15)
                query.Options.ReturnImmediately = True
            End If
            queryCollection = query.Get()
            For Each m As ManagementObject In queryCollection
                Try
                    Dim NetConnectionID As String
                    NetConnectionID = ""
                    Try
                        NetConnectionID = CStr(m("NetConnectionID"))

                    Catch ex As Exception
                    End Try
                    ' CStr of a null property gives Nothing. Only adapters with a non-empty
                    ' NetConnectionID are kept.
                    If Not NetConnectionID Is Nothing Then
                        If NetConnectionID <> "" Then
                            Dim NetworkAdapter As NetworkAdapter
                            NetworkAdapter = New NetworkAdapter()
                            NetworkAdapter.InstanceName = NetConnectionID
                            Dim ConnectionStatus As Object
                            ' -1 matches no Case, so an unparsable status keeps "unknown" from the
                            ' constructor and the adapter is never treated as connected.
                            ConnectionStatus = -1
                            Try
                                ConnectionStatus = UInt16.Parse(CStr(m("NetConnectionStatus")))
                            Catch ex As Exception
                            End Try

                            Select Case ConnectionStatus
                                Case 0
                                    NetworkAdapter.ConnectionStatus = "Disconnected"
                                Case 1
                                    NetworkAdapter.ConnectionStatus = "Connecting"
                                Case 2
                                    NetworkAdapter.ConnectionStatus = "Connected"
                                Case 3
                                    NetworkAdapter.ConnectionStatus = "Disconnecting"
                                Case 4
                                    NetworkAdapter.ConnectionStatus = "Hardware not present"
                                Case 5
                                    NetworkAdapter.ConnectionStatus = "Hardware disabled"
                                Case 6
                                    NetworkAdapter.ConnectionStatus = "Hardware malfunction"
                                Case 7
                                    NetworkAdapter.ConnectionStatus = "Media disconnected"
                                Case 8
                                    NetworkAdapter.ConnectionStatus = "Authenticating"
                                Case 9
                                    NetworkAdapter.ConnectionStatus = "Authentication succeeded"
                                Case 10
                                    NetworkAdapter.ConnectionStatus = "Authentication failed"
                                Case 11
                                    NetworkAdapter.ConnectionStatus = "Invalid address"
                                Case 12
                                    NetworkAdapter.ConnectionStatus = "Credentials required"
                            End Select
                            Try
                                NetworkAdapter.Speed = CULng(m("Speed"))
                            Catch ex As Exception
                            End Try
                            Try
                                ' The raw WMI value is stored, which is why Name is typed Object.
                                ' It is the key for matching the perf counter rows below.
                                NetworkAdapter.Name = m("Name")
                            Catch ex As Exception
                            End Try
                            Me.NetworkAdapters.Add(NetworkAdapter)
                        End If
                    End If
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception

        End Try

        Try
            query = New ManagementObjectSearcher("\root\CIMV2", "SELECT * FROM Win32_PerfFormattedData_Tcpip_NetworkInterface")
            If UseWMITimeout Then
                query.Options.Timeout = New System.TimeSpan(0, 0, 15)
                query.Options.ReturnImmediately = True
            End If
            queryCollection = query.Get()
            For Each m As ManagementObject In queryCollection
                Try
                    Dim TargetString As String
                    TargetString = ""
                    TargetString = CStr(m("Name"))
                    If Not TargetString Is Nothing Then
                        ' Perf counter names and adapter names are compared uppercased with
                        ' everything but ASCII letters and digits removed, so names that differ
                        ' only in punctuation or spacing match. Only the first matching adapter
                        ' takes a row.
                        TargetString = OnlyAlphaNumericChars(TargetString.ToUpper())
                        For Each NA As NetworkAdapter In NetworkAdapters
                            ' An adapter whose Name is Nothing makes this late-bound call throw,
                            ' and the Catch abandons the current counter row.
                            If OnlyAlphaNumericChars(NA.Name.toupper()) = TargetString Then
                                Try
                                    NA.CurrentBandwidth = CULng(m("CurrentBandwidth"))
                                Catch ex As Exception

                                End Try
                                Try
                                    NA.BytesReceivedPerSec = CULng(m("BytesReceivedPerSec"))
                                Catch ex As Exception

                                End Try
                                Try
                                    NA.BytesSentPerSec = CULng(m("BytesSentPerSec"))
                                Catch ex As Exception

                                End Try
                                Try
                                    NA.PacketsReceivedDiscarded = CULng(m("PacketsReceivedDiscarded"))
                                Catch ex As Exception

                                End Try
                                Try
                                    NA.PacketsReceivedErrors = CULng(m("PacketsReceivedErrors"))
                                Catch ex As Exception

                                End Try
                                Exit For
                            End If
                        Next
                    End If
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception

        End Try

    End Sub
    'Fan
    <Serializable()> _
    Public Class clsFan
        Public Name As String
        ''' <summary>
        ''' Defaults to "OK", but Fill overwrites it from WMI for every fan it adds.
        ''' </summary>
        Public Status As String
        Sub New()
            Name = ""
            Status = "OK"
        End Sub
        Public Function ToStringPlain() As String
            Dim Msg As String
            Msg = ""
            Msg = Msg & "Name: " & Me.Name & vbCrLf
            Msg = Msg & "Status " & Me.Status & vbCrLf
            Return Msg
        End Function
    End Class

    'Operating System
    <Serializable()> _
    Public Class clsOS
        Public OSVersion As String
        Public Platform As String
        Public OSVersionInterpreted As String
        Public VersionMajor As Integer
        Public VersionMinor As Integer
        Public VersionBuild As Integer
        Public VersionRevision As Integer
        Public ServicePack As String
        Public OSVersionInterpretedFull As String
        Public WMIOSVersion As String
        Public WMIOSArchitecture As String
        Public VersionServicePackString As String
        Public OSVersionBestInterpreted As String
        Sub New()
            Me.OSVersion = System.Environment.OSVersion.ToString()
            Me.Platform = System.Environment.OSVersion.Platform.ToString()

            OSVersionInterpreted = GetOSVersion()
            Me.VersionMajor = System.Environment.OSVersion.Version.Major
            Me.VersionMinor = System.Environment.OSVersion.Version.Minor
            Me.VersionBuild = System.Environment.OSVersion.Version.Build
            Me.VersionRevision = System.Environment.OSVersion.Version.Revision
            Me.ServicePack = System.Environment.OSVersion.ServicePack
            OSVersionInterpretedFull = ""
            WMIOSVersion = ""
            WMIOSArchitecture = ""
            VersionServicePackString = ""
            OSVersionBestInterpreted = ""
            ' GetOSVersion returns "Unknown" for versions it does not list, e.g. NT 6.2 and later,
            ' which reach the final Return. The raw OSVersion text is then used instead.
            If OSVersionInterpreted.ToUpper() = "UNKNOWN" Then
                OSVersionInterpretedFull = OSVersion
            Else
                OSVersionInterpretedFull = OSVersionInterpreted & " " & VersionMajor & "." & VersionMinor & "." & VersionBuild & " " & ServicePack
                OSVersionInterpretedFull = OSVersionInterpretedFull.Trim
            End If
            ' Always built from Environment numbers. Trim drops the trailing space when
            ' ServicePack is empty.
            VersionServicePackString = VersionMajor & "." & VersionMinor & "." & VersionBuild & " " & ServicePack
            VersionServicePackString = VersionServicePackString.Trim
        End Sub
        Private Function GetOSVersion() As String
            Select Case System.Environment.OSVersion.Platform
                Case PlatformID.Win32S
                    Return "Win 3.1"
                Case PlatformID.Win32Windows
                    Select Case System.Environment.OSVersion.Version.Minor
                        Case 0
                            Return "Win95"
                        Case 10
                            Return "Win98"
                        Case 90
                            Return "WinME"
                        Case Else
                            Return "Unknown"
                    End Select
                Case PlatformID.Win32NT
                    Select Case System.Environment.OSVersion.Version.Major
                        Case 3
                            Return "NT 3.51"
                        Case 4
                            Return "NT 4.0"
                        Case 5
                            Select Case System.Environment.OSVersion.Version.Minor
                                Case 0
                                    Return "Win2000"
                                Case 1
                                    Return "WinXP"
                                Case 2
                                    Return "Win2003"
                            End Select
                        Case 6
                            Select Case System.Environment.OSVersion.Version.Minor
                                Case 0
                                    Return "Vista/Win2008Server"
                                Case 1
                                    Return "Windows7"
                            End Select
                    End Select

                Case PlatformID.WinCE
                    Return "Win CE"
                Case Else
                    Return "Unknown"
            End Select
            Return "Unknown"
        End Function
    End Class
    'CPU
    <Serializable()> _
    Public Class clsCPU
        Public Processors As Collection
        Public PercentUtilized As Long
        Public PercentAvailable As Long
        ''' <summary>
        ''' With an empty Processors collection these defaults report 100 available.
        ''' </summary>
        Sub New()
            Me.Processors = New Collection()
            PercentUtilized = 0
            PercentAvailable = 100
        End Sub
    End Class
    <Serializable()> _
    Public Class Processor
        Public ProcessorID As String
        Public NumberOfCores As Long
        Public NumberOfLogicalProcessors As Long
        Public PercentUtilized As Long
        Public PercentAvailable As Long
        Public Architecture As String
        Public MaxClockSpeed As Long
        Public CurrentClockSpeed As Long
        Sub New()
            ProcessorID = ""
            NumberOfCores = 0
            NumberOfLogicalProcessors = 0
            PercentUtilized = 0
            ' PercentAvailable starts at 100 here and in the other reading classes, so a reading
            ' that never arrives scores as fully available and is not flagged.
            PercentAvailable = 100
            Architecture = "unknown"
            MaxClockSpeed = 0L
            CurrentClockSpeed = 0L
        End Sub
        Public Function ToStringPlain() As String
            Dim Msg As String
            Msg = ""
            Msg = Msg & "Processor ID: " & Me.ProcessorID & vbCrLf
            Msg = Msg & "Percent Utilized: " & CStr(Me.PercentUtilized) & vbCrLf
            Msg = Msg & "Number Of Cores: " & CStr(Me.NumberOfCores) & vbCrLf
            Msg = Msg & "Number Of Logical Processors: " & CStr(Me.NumberOfLogicalProcessors) & vbCrLf
            Msg = Msg & "Architecture: " & Me.Architecture & vbCrLf
            Return Msg
        End Function

    End Class
    'ThermalZone
    <Serializable()> _
    Public Class ThermalZone
        Public InstanceName As String
        Public CriticalTripPoint As Long
        Public CurrentTemperature As Long
        Public PassiveTripPoint As Long
        Public PercentUtilized As Long
        Public PercentAvailable As Long
        Sub New()
            InstanceName = ""
            CriticalTripPoint = 0
            CurrentTemperature = 0
            PassiveTripPoint = 0
            PercentUtilized = 0
            PercentAvailable = 100
        End Sub
        Public Function ToStringPlain() As String
            Dim Msg As String
            Msg = ""
            Msg = Msg & "Instance Name: " & Me.InstanceName & vbCrLf
            Msg = Msg & "Current Temperature: " & CStr(Me.CurrentTemperature) & vbCrLf
            Msg = Msg & "Passive Trip Point: " & CStr(Me.PassiveTripPoint) & vbCrLf
            Msg = Msg & "Critical Trip Point: " & CStr(Me.CriticalTripPoint) & vbCrLf
            Return Msg
        End Function
    End Class
    'Memory
    <Serializable()> _
    Public Class clsMemory
        Public TotalPhysicalMemory As UInt64
        Public FreePhysicalMemory As UInt64
        Public PercentUtilized As Long
        Public PercentAvailable As Long
        Sub New()
            TotalPhysicalMemory = 0UL
            FreePhysicalMemory = 0UL
            PercentUtilized = 0
            PercentAvailable = 100
        End Sub
        Public Function ToStringPlain() As String
            Dim Msg As String
            Msg = ""
            Msg = Msg & "Total Physical Memory MB: " & CStr(Me.TotalPhysicalMemory) & vbCrLf
            Msg = Msg & "Free Physical Memory MB: " & CStr(Me.FreePhysicalMemory) & vbCrLf
            Msg = Msg & "Percent Utilized: " & CStr(Me.PercentUtilized) & vbCrLf
            Return Msg
        End Function
    End Class
    'NetworkAdapter
    <Serializable()> _
    Public Class NetworkAdapter
        Public InstanceName As String
        Public Name As Object
        Public ConnectionStatus As String
        Public Speed As UInt64
        Public CurrentBandwidth As UInt64
        Public BytesReceivedPerSec As UInt64
        Public BytesSentPerSec As UInt64
        Public PacketsReceivedDiscarded As UInt64
        Public PacketsReceivedErrors As UInt64
        Public PercentUtilized As Long
        Public PercentAvailable As Long
        Sub New()
            InstanceName = ""
            Name = ""
            ConnectionStatus = "unknown"
            Speed = 0UL
            CurrentBandwidth = 0UL
            BytesReceivedPerSec = 0UL
            BytesSentPerSec = 0UL
            PacketsReceivedDiscarded = 0UL
            PacketsReceivedErrors = 0UL
            PercentUtilized = 0
            PercentAvailable = 100
        End Sub
        Public Function ToStringPlain() As String
            Dim Msg As String
            Msg = ""
            Msg = Msg & "Instance Name: " & InstanceName & vbCrLf
            Msg = Msg & "Name: " & Me.Name & vbCrLf
            Msg = Msg & "Connection Status: " & Me.ConnectionStatus & vbCrLf
            Msg = Msg & "Speed: " & CStr(Me.Speed) & vbCrLf
            Msg = Msg & "Current Bandwidth: " & CStr(Me.CurrentBandwidth) & vbCrLf
            Msg = Msg & "Bytes Received Per Sec: " & CStr(Me.BytesReceivedPerSec) & vbCrLf
            Msg = Msg & "Bytes Sent Per Sec: " & CStr(Me.BytesSentPerSec) & vbCrLf
            Msg = Msg & "Packets Received Discarded: " & CStr(Me.PacketsReceivedDiscarded) & vbCrLf
            Msg = Msg & "Packets Received Errors: " & CStr(Me.PacketsReceivedErrors) & vbCrLf
            Return Msg
        End Function
    End Class
    Public OS As New clsOS()
    Public CPU As New clsCPU()
    Public ThermalZones As New Collection()
    Public Fans As New Collection()
    Public NetworkAdapters As New Collection()
    Public Memory As New clsMemory()
    Public Attributes As New Collection()
    Public UseWMITimeout As Boolean = True
    Public LastPingCntUsed As Long = 0
    ''' <summary>
    ''' One scored reading. ID is numbered per kind in enumeration order (CPU, RAM, TEMPn, FANn,
    ''' PINGn, NETn), and UniqueID is built from the source's name.
    ''' </summary>
    <Serializable()> _
    Public Class MachineAttribute
        Public ID As String
        Public UniqueID As String
        Public Status As String
        Public FlagPerformance As Boolean
        Public FlagErrorRate As Boolean
        Public FlagCount As Boolean
        ''' <summary>
        ''' Byte: assigning a Long outside 0..255 throws OverflowException, which the callers' Catch
        ''' blocks turn into a dropped attribute or a Value left at 0.
        ''' </summary>
        Public Value As Byte
        ''' <summary>
        ''' The UInt16 raw fields reject negative values the same way, e.g. a temperature below 0;
        ''' the callers catch this and keep the field at 0.
        ''' </summary>
        Public RawWord1 As UInt16
        Public RawWord2 As UInt16
        Public RawWord3 As UInt16
        Public Threshold As Byte
        Public Failure As Boolean
        Public FailureTypeAdvisory As Boolean
        Public Description As String
        Public DescriptionLong As String
        Public Better As String
        Public CriticalAttribute As Boolean
        Public CustomAlarmSetting As Boolean = False
        Public CustomAlarmIgnore As Boolean = False
        Sub New()
            ID = ""
            UniqueID = ""
            ' Status stays "OK" unless the final pass in the MachineInformation constructor sets
            ' "Advisory".
            Status = "OK"
        End Sub
    End Class
#Region "Helper Functions"

    ''' <summary>
    ''' Trims, then keeps only characters matching [0-9A-Za-z]. Empty or all-punctuation input gives
    ''' "".
    ''' </summary>
    Private Function OnlyAlphaNumericChars(ByVal OrigString As String) As String
        Dim sChr As String, StringLen As Long, CharPos As Long, RebuildString As String
        RebuildString = ""
        OrigString = Trim(OrigString)
        StringLen = Len(OrigString)
        For CharPos = 1 To StringLen
            sChr = Mid(OrigString, CharPos, 1)
            If IsAlphaNumeric(sChr) Then
                RebuildString = RebuildString & sChr
            End If
        Next
        OnlyAlphaNumericChars = RebuildString
    End Function
    Private Function IsAlphaNumeric(ByVal sChr As String) As Boolean
        'EXAMPLES:  MsgBox IsAlphaNumeric("%")  = FALSE         'NON ALPHANUMERIC
        '           MsgBox IsAlphaNumeric("A")  = TRUE          'CHARACTER ALPHABETIC
        '           MsgBox IsAlphaNumeric("9")  = TRUE          'DIGIT
        IsAlphaNumeric = sChr Like "[" & "0-9A-Za-z" & "]"
    End Function
    ''' <summary>
    ''' Filters rather than validates: any mix of the kept characters passes, e.g. "abc" stays
    ''' "abc".
    ''' </summary>
    Private Function OnlyIPAddressChars(ByVal OrigString As String) As String
        Dim sChr As String, StringLen As Long, CharPos As Long, RebuildString As String
        RebuildString = ""
        OrigString = Trim(OrigString)
        StringLen = Len(OrigString)
        For CharPos = 1 To StringLen
            sChr = Mid(OrigString, CharPos, 1)
            If IsIPAddressChar(sChr) Then
                RebuildString = RebuildString & sChr
            End If
        Next
        OnlyIPAddressChars = RebuildString
    End Function
    Private Function IsIPAddressChar(ByVal sChr As String) As Boolean
        'EXAMPLES:  MsgBox IsIPAddressChar("%")  = TRUE          'ZONE SEPARATOR
        '           MsgBox IsIPAddressChar("A")  = TRUE          'HEX DIGIT
        '           MsgBox IsIPAddressChar("9")  = TRUE          'DIGIT
        IsIPAddressChar = sChr Like "[" & "0-9A-Fa-f%:." & "]"
    End Function

#End Region
End Class
