using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("MultiNetATLLib.Tests")]
