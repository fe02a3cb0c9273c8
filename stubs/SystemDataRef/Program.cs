// Build tool of the OLE DB stand-in: copies System.Data.dll (a reference assembly) with every
// type of namespace System.Data.OleDb made non-public. Usage: SystemDataRef <in> <out>
using System.IO;
using Mono.Cecil;

var module = ModuleDefinition.ReadModule(args[0]);
foreach (var type in module.Types)
{
    if (type.Namespace == "System.Data.OleDb") type.IsPublic = false;
}
Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(args[1])));
module.Write(args[1] + ".tmp");
module.Dispose();
File.Move(args[1] + ".tmp", args[1], true);
