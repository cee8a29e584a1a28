' The tests (tests/VDM.Tests) reach the start path's Friend members: GlobalVars, the settings.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("VDM.Tests")>
