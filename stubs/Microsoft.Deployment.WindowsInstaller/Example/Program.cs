// Stand-in for the Windows Installer: loads WLManagedCA.dll, sets the properties given as NAME=VALUE,
// runs the custom action named, and prints the action's log and the properties after it.
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Microsoft.Deployment.WindowsInstaller;

namespace InstallerExample
{
    internal static class Program
    {
        private static int Main(string[] args)
        {
            if (args.Length < 1 || args.Skip(1).Any(a => a.IndexOf('=') < 1))
            {
                Console.Error.WriteLine("usage: InstallerExample.exe ACTION [NAME=VALUE ...]");
                return 2;
            }
            var actionName = args[0];
            var assemblyPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WLManagedCA.dll");
            var assembly = Assembly.LoadFrom(assemblyPath);

            // The installer finds the action by the name in its [CustomAction] attribute, else by the method's name.
            var actions = assembly.GetTypes()
                .SelectMany(t => t.GetMethods(BindingFlags.Public | BindingFlags.Static))
                .Select(m => new { Method = m, Attribute = m.GetCustomAttribute<CustomActionAttribute>() })
                .Where(a => a.Attribute != null)
                .ToDictionary(a => a.Attribute.Name ?? a.Method.Name, a => a.Method);
            MethodInfo action;
            if (!actions.TryGetValue(actionName, out action))
            {
                Console.Error.WriteLine($"no custom action {actionName} in {assemblyPath}; it has: {string.Join(", ", actions.Keys)}");
                return 2;
            }

            var session = new Session(Console.Out);
            foreach (var arg in args.Skip(1))
            {
                var eq = arg.IndexOf('=');
                session[arg.Substring(0, eq)] = arg.Substring(eq + 1);
            }

            Console.WriteLine($"== log of {actionName}");
            ActionResult result;
            try
            {
                result = (ActionResult)action.Invoke(null, new object[] { session });
            }
            catch (TargetInvocationException e)
            {
                // An exception out of a custom action fails it, as in the installer.
                Console.WriteLine($"custom action {actionName} threw: {e.InnerException}");
                result = ActionResult.Failure;
            }
            Console.WriteLine($"== {actionName} returned {result}");
            Console.WriteLine("== properties");
            foreach (var name in session.PropertyNames)
            {
                Console.WriteLine($"{name}={session[name]}");
            }
            return result == ActionResult.Success ? 0 : 1;
        }
    }
}
