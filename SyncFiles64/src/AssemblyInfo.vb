' The tests reach the engine's own classes, which are Friend.
<Assembly: Runtime.CompilerServices.InternalsVisibleTo("Sync.Tests")>
