using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("eiTimers.Tests")]
