' Lets tests/VDM.Tests reach the program's Friend classes.
<Assembly: Runtime.CompilerServices.InternalsVisibleTo("VDM.Tests")>
