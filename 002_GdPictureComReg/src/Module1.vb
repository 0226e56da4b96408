''' <summary>
''' Registers a COM interop library from the application's own folder by running the .NET regasm
''' tool, first from the 32-bit framework folder and then, only in a 64-bit process, from the 64-bit
''' one. Only the 32-bit pass shows a message when regasm is missing.
''' </summary>
Module Module1

	Sub Main()
		register(False, True)
		If IntPtr.Size = 8 Then
			register(True, False)
		End If
	End Sub

	Private Sub register(ByVal x64 As Boolean, ByVal alertIfAny As Boolean)
		Dim WorkingDirectory As String = My.Application.Info.DirectoryPath
		Dim RegAsmPath As String
		Dim Parameter As String
		Dim FwkPath As String
		Dim RegAsmExists As Boolean
		RegAsmPath = ""
		RegAsmExists = False
		If Not x64 Then
			FwkPath = Environment.GetEnvironmentVariable("SystemRoot") + "\Microsoft.NET\Framework\"
		Else
			FwkPath = Environment.GetEnvironmentVariable("SystemRoot") + "\Microsoft.NET\Framework64\"
		End If
		' The v2.0.50727 regasm is preferred; v4.0.30319 is tried only when it is absent.
		If IO.File.Exists(FwkPath + "v2.0.50727\regasm.exe") Then
			RegAsmPath = FwkPath + "v2.0.50727\regasm.exe"
			RegAsmExists = True
		ElseIf IO.File.Exists(FwkPath + "v4.0.30319\regasm.exe") Then
			RegAsmPath = FwkPath + "v4.0.30319\regasm.exe"
			RegAsmExists = True
		End If
		Parameter = """" + WorkingDirectory + "\TorsaLio.dll"" /codebase /tlb"
		If x64 Then
			' The 64-bit pass names its type library separately so it differs from the
			' default-named 32-bit one.
			Parameter += ":TorsaLio.64.tlb"
		End If
		If RegAsmExists Then
			Dim Prc As Process = Process.Start(RegAsmPath, Parameter)
			' Waiting keeps the 32-bit registration finished before the 64-bit pass starts.
			Prc.WaitForExit()
		ElseIf alertIfAny Then
			MsgBox("regasm not found. You will have to register the COM interop edition manually.")
		End If
	End Sub

End Module
