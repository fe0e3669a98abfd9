using System.Runtime.CompilerServices;

// The tests reach the undo manager's internal members.
[assembly: InternalsVisibleTo("Norritia.WPF.Flow.Tests")]
