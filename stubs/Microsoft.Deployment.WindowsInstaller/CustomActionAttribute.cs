// Stand-in for the Windows Installer: marks a static method that the installer may run as a custom action.
using System;

namespace Microsoft.Deployment.WindowsInstaller
{
    [AttributeUsage(AttributeTargets.Method)]
    public sealed class CustomActionAttribute : Attribute
    {
        public CustomActionAttribute()
        {
        }

        // The name the installer knows the action by; none given means the method's own name.
        public string Name { get; set; }
    }
}
