''' <summary>
''' Holds one program-wide MyGlobals value, g_Settings, reachable anywhere in the assembly.
''' </summary>
Friend Module Module1
    Friend g_Settings As MyGlobals
End Module
