// Build-time tool: writes a copy of the installed Mono's System.DirectoryServices.dll in which these members behave as
// on .NET Framework, where Mono's fail (the copy goes beside the program, which Mono loads first):
//  - DirectorySearcher.SearchRoot, never set, is an entry for the default naming context whose Path is
//    "LDAP://" + that DN (Mono leaves it null);
//  - DirectoryEntry's ADsPath of a server-less path "LDAP://DC=x,DC=y" names the default server and port
//    (Mono reads the DN as the host name);
//  - PropertyCollection keeps property names as the server spells them (operatingSystem), found in any case
//    (Mono lower-cases them, so PropertyNames never reads operatingSystem).
// usage: mono DirectoryServicesPatch.exe MONO/System.DirectoryServices.dll OUT/System.DirectoryServices.dll
using System.IO;
using System.Linq;
using Mono.Cecil;
using Mono.Cecil.Cil;

static class DirectoryServicesPatch
{
    static void Main(string[] args)
    {
        var resolver = new DefaultAssemblyResolver();
        resolver.AddSearchDirectory(Path.GetDirectoryName(Path.GetFullPath(args[0])));
        ModuleDefinition module = ModuleDefinition.ReadModule(args[0], new ReaderParameters { AssemblyResolver = resolver });
        TypeDefinition entry = module.GetType("System.DirectoryServices.DirectoryEntry");
        TypeDefinition searcher = module.GetType("System.DirectoryServices.DirectorySearcher");
        MethodDefinition Method(TypeDefinition type, string name, int parameters = 0) =>
            type.Methods.First(m => m.Name == name && m.Parameters.Count == parameters);
        MethodReference String(string name, params System.Type[] parameters) => module.ImportReference(typeof(string).GetMethod(name, parameters));

        // get_SearchRoot: if (_SearchRoot == null) _SearchRoot = new DirectoryEntry("LDAP://" + new DirectoryEntry().Fdn);
        FieldDefinition root = searcher.Fields.First(f => f.Name == "_SearchRoot");
        MethodDefinition getRoot = Method(searcher, "get_SearchRoot");
        getRoot.Body.Instructions.Clear();
        ILProcessor il = getRoot.Body.GetILProcessor();
        Instruction done = il.Create(OpCodes.Ldarg_0);
        il.Emit(OpCodes.Ldarg_0);
        il.Emit(OpCodes.Ldfld, root);
        il.Emit(OpCodes.Brtrue, done);
        il.Emit(OpCodes.Ldarg_0);
        il.Emit(OpCodes.Ldstr, "LDAP://");
        il.Emit(OpCodes.Newobj, Method(entry, ".ctor"));
        il.Emit(OpCodes.Call, Method(entry, "get_Fdn"));
        il.Emit(OpCodes.Call, String("Concat", typeof(string), typeof(string)));
        il.Emit(OpCodes.Newobj, entry.Methods.First(m => m.IsConstructor && m.Parameters.Count == 1 && m.Parameters[0].ParameterType.FullName == "System.String"));
        il.Emit(OpCodes.Stfld, root);
        il.Append(done);
        il.Emit(OpCodes.Ldfld, root);
        il.Emit(OpCodes.Ret);

        // get_ADsPath: a path "LDAP://" + DN with no server in it gives new LdapUrl(DefaultHost, DefaultPort, DN).ToString().
        MethodDefinition getPath = Method(entry, "get_ADsPath");
        Instruction original = getPath.Body.Instructions[0];
        MethodReference ldapUrl = getPath.Body.Instructions.Where(i => i.OpCode == OpCodes.Newobj).Select(i => (MethodReference)i.Operand)
            .First(m => m.DeclaringType.Name == "LdapUrl" && m.Parameters.Count == 3);
        var path = new VariableDefinition(module.TypeSystem.String);
        getPath.Body.Variables.Add(path);
        il = getPath.Body.GetILProcessor();
        Instruction[] check =
        {
            il.Create(OpCodes.Ldarg_0), il.Create(OpCodes.Call, Method(entry, "get_Path")), il.Create(OpCodes.Stloc, path),
            il.Create(OpCodes.Ldloc, path), il.Create(OpCodes.Brfalse, original),
            il.Create(OpCodes.Ldloc, path), il.Create(OpCodes.Ldstr, "LDAP://"), il.Create(OpCodes.Callvirt, String("StartsWith", typeof(string))),
            il.Create(OpCodes.Brfalse, original),
            il.Create(OpCodes.Ldloc, path), il.Create(OpCodes.Ldc_I4, '/'), il.Create(OpCodes.Ldc_I4_7),
            il.Create(OpCodes.Callvirt, String("IndexOf", typeof(char), typeof(int))), il.Create(OpCodes.Ldc_I4_0), il.Create(OpCodes.Bge, original),
            il.Create(OpCodes.Ldloc, path), il.Create(OpCodes.Ldc_I4, '='), il.Create(OpCodes.Callvirt, String("IndexOf", typeof(char))),
            il.Create(OpCodes.Ldc_I4_0), il.Create(OpCodes.Ble, original),
            il.Create(OpCodes.Ldarg_0), il.Create(OpCodes.Call, Method(entry, "get_DefaultHost")),
            il.Create(OpCodes.Ldarg_0), il.Create(OpCodes.Call, Method(entry, "get_DefaultPort")),
            il.Create(OpCodes.Ldloc, path), il.Create(OpCodes.Ldc_I4_7), il.Create(OpCodes.Callvirt, String("Substring", typeof(int))),
            il.Create(OpCodes.Newobj, ldapUrl), il.Create(OpCodes.Callvirt, module.ImportReference(typeof(object).GetMethod("ToString"))),
            il.Create(OpCodes.Ret),
        };
        foreach (Instruction i in check.Reverse()) il.InsertBefore(getPath.Body.Instructions[0], i);

        // PropertyCollection: a case-insensitive table, and get_Item adds a new name as given rather than lower-cased.
        TypeDefinition properties = module.GetType("System.DirectoryServices.PropertyCollection");
        MethodDefinition ctor = properties.Methods.First(m => m.IsConstructor && m.Parameters.Count == 1);
        Instruction table = ctor.Body.Instructions.First(i => i.OpCode == OpCodes.Newobj && ((MethodReference)i.Operand).DeclaringType.Name == "Hashtable");
        ctor.Body.GetILProcessor().InsertBefore(table, Instruction.Create(OpCodes.Call,
            module.ImportReference(typeof(System.StringComparer).GetProperty("OrdinalIgnoreCase").GetGetMethod())));
        table.Operand = module.ImportReference(typeof(System.Collections.Hashtable).GetConstructor(new[] { typeof(System.Collections.IEqualityComparer) }));
        MethodDefinition item = Method(properties, "get_Item", 1);
        item.Body.GetILProcessor().Remove(item.Body.Instructions.Last(i => i.OpCode == OpCodes.Callvirt && ((MethodReference)i.Operand).Name == "ToLower"));

        module.Write(args[1]);
    }
}
