Imports System.Runtime.InteropServices

<Assembly: ComVisible(True)>
<Assembly: CLSCompliant(True)> 
