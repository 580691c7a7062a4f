''' <summary>
''' Six network settings; each value's number is the setting index sent to the device.
''' </summary>
Public Enum IpInformation
	Unit_IP
	Remote_IP
	Gateway
	Subnet_Mask
	Local_Port
	Remote_Port
End Enum
