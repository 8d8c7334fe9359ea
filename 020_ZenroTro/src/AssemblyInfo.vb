' The shared test project reaches the Friend helpers (Globals, PDFRendering).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Enterprise.Tests")>
