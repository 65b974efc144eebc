''' <summary>
''' Declares bindings to VXI-11.dll and constants used with them, in three groups: functions that
''' read or change an instrument's stored network and bus settings, functions that open a link to a
''' device by primary and secondary address and then drive it, and lower-level bus helpers for raw
''' commands, ATN, REN and listener searches. Every link function takes the Integer handle that
''' create_link writes into its ByRef link argument, and destroy_link takes that handle back. Most
''' functions return the Short status codes listed in the header, while findVXIserver and initEth488
''' return Integer.
''' </summary>
Module VXI11lib
' VXI-11 LIBRARY
' ==============================

' Status codes
'

' Unless otherwise noted, the status code is positive.


' Generic reason codes
'  VXI11_SUCCESS			IDN_SUCCESS		0x00
'  VXI11_ALREADY			IDN_ALREADY		0x01
'  VXI11_NOTRESP		-3
'  VXI11_NONAME			-10
'  VXI11_TOOLONG		-12

' Generic Fail code
'  VXI11_FAIL			IDN_FAIL		-1

' Post from IDN_FAIL by user
' ===============
'  VXI11_CURRENT_IP			-30
'  VXI11_DHCP_FAIL			-31
'  VXI11_RARP_FAIL			-32
'  VXI11_BOOTP_FAIL			-33

' Errors returned at config program time
' ===============

' System errors.
'  VXI11_NO_RESPONSE	-3

' Input errors.
'  VXI11_BADNAME			-10
'  VXI11_NOARG			-14
'  VXI11_TOOMANYARGS		-16

' Data out of range.
'  VXI11_BADIPVAL			-40
'  VXI11_BADMASKVAL		-41
'  VXI11_BADGWVAL		-42
'  VXI11_BADTOUTVAL		-43
'  VXI11_BADIPORDER		-44

Declare Function initConfig Lib "VXI-11.dll" Alias "_initConfig@4" (ByVal server As String) As Short
Declare Function interface_name Lib "VXI-11.dll" Alias "_interface_name@8" (ByVal action As Integer, ByVal name As String) As Short
''' <summary>
''' The setting is passed ByRef, so the DLL receives a pointer and can store the current value into
''' the caller's variable as well as read one from it.
''' </summary>
Declare Function comm_timeout Lib "VXI-11.dll" Alias "_comm_timeout@8" (ByVal action As Integer, ByRef timeout As Integer) As Short
Declare Function hostname Lib "VXI-11.dll" Alias "_hostname@8" (ByVal action As Integer, ByVal name As String) As Short
Declare Function static_ip_mode Lib "VXI-11.dll" Alias "_static_ip_mode@8" (ByVal action As Integer, ByRef mode As Integer) As Short
''' <summary>
''' Here the address is one 32-bit Integer, and the four octets are packed into it.
''' </summary>
Declare Function ip_number Lib "VXI-11.dll" Alias "_ip_number@8" (ByVal action As Integer, ByRef ip As Integer) As Short
Declare Function netmask Lib "VXI-11.dll" Alias "_netmask@8" (ByVal action As Integer, ByRef mask As Integer) As Short
Declare Function gateway Lib "VXI-11.dll" Alias "_gateway@8" (ByVal action As Integer, ByRef ip As Integer) As Short
''' <summary>
''' This binds the same _ip_number@8 entry point a second time, passing the address as a Byte array.
''' The array is marshalled as a pointer, so the stack size stays 8 and the decoration still
''' matches.
''' </summary>
Declare Function ip_numberb Lib "VXI-11.dll" Alias "_ip_number@8" (ByVal action As Integer, ByVal ip() As Byte) As Short
Declare Function netmaskb Lib "VXI-11.dll" Alias "_netmask@8" (ByVal action As Integer, ByVal mask() As Byte) As Short
Declare Function gatewayb Lib "VXI-11.dll" Alias "_gateway@8" (ByVal action As Integer, ByVal ip() As Byte) As Short
Declare Function keepalive Lib "VXI-11.dll" Alias "_keepalive@8" (ByVal action As Integer, ByRef time As Integer) As Short
Declare Function reload_config Lib "VXI-11.dll" Alias "_reload_config@0" () As Short
Declare Function commit_config Lib "VXI-11.dll" Alias "_commit_config@0" () As Short
Declare Function reboot Lib "VXI-11.dll" Alias "_reboot@0" () As Short
Declare Function fw_revision Lib "VXI-11.dll" Alias "_fw_revision@8" (ByVal action As Integer, ByVal revision As String) As Short
Declare Function reload_factory Lib "VXI-11.dll" Alias "_reload_factory@0" () As Short
Declare Function mac_address Lib "VXI-11.dll" Alias "_mac_address@8" (ByVal action As Integer, ByVal mac As String) As Short
''' <summary>
''' image selects the target as an Integer, while the image data is named by filename.
''' </summary>
Declare Function flash_file Lib "VXI-11.dll" Alias "_flash_file@8" (ByVal image As Integer, ByVal filename As String) As Short
Declare Function flash_file_internal Lib "VXI-11.dll" Alias "_flash_file_internal@4" (ByVal filename As String) As Short
Declare Function flash_webservice Lib "VXI-11.dll" Alias "_flash_webservice@4" (ByVal filename As String) As Short 'with 7583 WebService support
Declare Function flash_9k_webservice Lib "VXI-11.dll" Alias "_flash_9k_webservice@4" (ByVal filename As String) As Short 'for 7583U WebService support
Declare Function gpib_address Lib "VXI-11.dll" Alias "_gpib_address@8" (ByVal action As Integer, ByRef addr As Integer) As Short
Declare Function system_controller Lib "VXI-11.dll" Alias "_system_controller@8" (ByVal action As Integer, ByRef mode As Integer) As Short
Declare Function auto_eos_mode Lib "VXI-11.dll" Alias "_auto_eos_mode@8" (ByVal action As Integer, ByRef mode As Integer) As Short
Declare Function eos_active_mode Lib "VXI-11.dll" Alias "_eos_active_mode@8" (ByVal action As Integer, ByRef mode As Integer) As Short
Declare Function eos_char Lib "VXI-11.dll" Alias "_eos_char@8" (ByVal action As Integer, ByRef eoschar As Integer) As Short
Declare Function idnReply Lib "VXI-11.dll" Alias "_idnReply@4" (ByVal reply As String) As Short 'This is only for debug purposes.
Declare Function serial_number Lib "VXI-11.dll" Alias "_serial_number@8" (ByVal action As Integer, ByVal snumb As String) As Short
Declare Function ren_mode Lib "VXI-11.dll" Alias "_ren_mode@8" (ByVal action As Integer, ByRef addr As Integer) As Short

''' <summary>
''' The decoration follows from the arguments: server pointer 4 + pad 4 + sad 4 + lck 4 + link
''' pointer 4 = 20 bytes. On success, link holds the handle used by every device_ and bus function
''' below.
''' </summary>
Declare Function create_link Lib "VXI-11.dll" Alias "_create_link@20" (ByVal server As String, ByVal pad As Integer, ByVal sad As Integer, ByVal lck As Integer, ByRef link As Integer) As Short
Declare Function destroy_link Lib "VXI-11.dll" Alias "_destroy_link@4" (ByVal link As Integer) As Short
Declare Function device_write Lib "VXI-11.dll" Alias "_device_write@12" (ByVal link As Integer, ByVal flags As Integer, ByVal data As String) As Short
''' <summary>
''' length is ByRef, so the DLL can report how many bytes it placed into data. The single-byte term
''' is still pushed as a 4-byte slot, which gives 5 × 4 = 20.
''' </summary>
Declare Function device_read Lib "VXI-11.dll" Alias "_device_read@20" (ByVal link As Integer, ByVal flags As Integer, ByVal data As String, ByRef length As Integer, ByVal term As Byte) As Short
Declare Function device_local Lib "VXI-11.dll" Alias "_device_local@4" (ByVal link As Integer) As Short
Declare Function device_remote Lib "VXI-11.dll" Alias "_device_remote@4" (ByVal link As Integer) As Short
Declare Function device_clear Lib "VXI-11.dll" Alias "_device_clear@4" (ByVal link As Integer) As Short
Declare Function device_trigger Lib "VXI-11.dll" Alias "_device_trigger@4" (ByVal link As Integer) As Short
''' <summary>
''' The status byte comes back through a ByRef Short, not through the return value, which carries
''' the status code.
''' </summary>
Declare Function device_readstb Lib "VXI-11.dll" Alias "_device_readstb@8" (ByVal link As Integer, ByRef res As Short) As Short
Declare Function device_lock Lib "VXI-11.dll" Alias "_device_lock@12" (ByVal link As Integer, ByVal flags As Integer, ByVal locktmo As Integer) As Short
Declare Function device_unlock Lib "VXI-11.dll" Alias "_device_unlock@4" (ByVal link As Integer) As Short

Declare Function setATN Lib "VXI-11.dll" Alias "_setATN@8" (ByVal link As Integer, ByVal mode As Integer) As Short
Declare Function setREN Lib "VXI-11.dll" Alias "_setREN@8" (ByVal link As Integer, ByVal mode As Integer) As Short
''' <summary>
''' typ selects which bus line or state is queried, and the answer is stored into result.
''' </summary>
Declare Function queryBusStatus Lib "VXI-11.dll" Alias "_queryBusStatus@12" (ByVal link As Integer, ByVal typ As Integer, ByRef result As Integer) As Short
Declare Function sendCmd Lib "VXI-11.dll" Alias "_sendCmd@8" (ByVal link As Integer, ByVal command As String) As Short
Declare Function devPresent Lib "VXI-11.dll" Alias "_devPresent@16" (ByVal link As Integer, ByRef present As Integer, ByVal pad As Integer, ByVal sad As Integer) As Short
Declare Function busAddress Lib "VXI-11.dll" Alias "_busAddress@8" (ByVal link As Integer, ByRef address As Integer) As Short
''' <summary>
''' addrs and results are ByRef Integer, so the DLL gets a pointer to a single Integer location.
''' limit is the count passed alongside them.
''' </summary>
Declare Function findListeners Lib "VXI-11.dll" Alias "_findListeners@16" (ByVal link As Integer, ByRef addrs As Integer, ByRef results As Integer, ByVal limit As Integer) As Short

''' <summary>
''' Unlike most declarations here, this one returns Integer. entry is passed by value alongside the
''' name buffer.
''' </summary>
Declare Function findVXIserver Lib "VXI-11.dll" Alias "_findVXIserver@8" (ByVal entry As Integer, ByVal name As String) As Integer
''' <summary>
''' As a Sub it returns nothing, so no status can be checked after disconnecting.
''' </summary>
Declare Sub disconnectEth488 Lib "VXI-11.dll" Alias "_disconnectEth488@0" ()
Declare Function initEth488 Lib "VXI-11.dll" Alias "_initEth488@4" (ByVal name As String) As Integer

' Commands
Public Const GoToLocalCommand As Short = &H1S
''' <summary>
''' The S suffix types each literal as Short. Values 0x01–0x0F are addressed commands in IEEE 488,
''' acting only on devices already addressed.
''' </summary>
Public Const SelectedDeviceClearCommand As Short = &H4S
Public Const ParallelPollConfigureCommand As Short = &H5S
Public Const GroupExecuteTriggerCommand As Short = &H8S
Public Const TakeControlCommand As Short = &H9S
''' <summary>
''' Values 0x10–0x1F are universal commands in IEEE 488, reaching every device on the bus without
''' addressing.
''' </summary>
Public Const LocalLockoutCommand As Short = &H11S
Public Const DeviceClearCommand As Short = &H14S
Public Const ParallelPollUnconfigureCommand As Short = &H15S
Public Const SerialPollEnableCommand As Short = &H18S
Public Const SerialPollDisableCommand As Short = &H19S
''' <summary>
''' Unlisten is listen address 31 in the listen group: 0x20 + 0x1F = 0x3F.
''' </summary>
Public Const UnlistenCommand As Short = &H3FS
''' <summary>
''' Untalk is talk address 31 in the talk group: 0x40 + 0x1F = 0x5F.
''' </summary>
Public Const UntalkCommand As Short = &H5FS
''' <summary>
''' Parallel poll enable and disable are secondary command bases, sent after Parallel Poll
''' Configure.
''' </summary>
Public Const ParallelPollEnableCommand As Short = &H60S
Public Const ParallelPollDisableCommand As Short = &H70S

''' <summary>
''' These are ordinal codes, not durations; for example, Timeout1Second is 11 rather than 1000, so
''' they must not be passed where a count of milliseconds is expected.
''' </summary>
Public Const TNONE As Short = 0
Public Const Timeout10Microseconds As Short = 1
Public Const Timeout30Microseconds As Short = 2
Public Const Timeout100Microseconds As Short = 3
Public Const Timeout300Microseconds As Short = 4
Public Const Timeout1Millisecond As Short = 5
Public Const Timeout3Milliseconds As Short = 6
Public Const Timeout10Milliseconds As Short = 7
Public Const Timeout30Milliseconds As Short = 8
Public Const Timeout100Milliseconds As Short = 9
Public Const Timeout300Milliseconds As Short = 10
Public Const Timeout1Second As Short = 11
Public Const Timeout10Seconds As Short = 13
Public Const Timeout30Seconds As Short = 14
Public Const Timeout100Seconds As Short = 15
Public Const Timeout300Seconds As Short = 16
Public Const Timeout1000Seconds As Short = 17
''' <summary>
''' ASCII line feed, 10 decimal. It is declared Short, so it needs a narrowing conversion before it
''' can go into a Byte parameter such as device_read's term.
''' </summary>
Public Const LineFeed As Short = &HAS

End Module
