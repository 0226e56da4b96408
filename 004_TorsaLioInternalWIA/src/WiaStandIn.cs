// STAND-IN: there is no WIA service and no COM here. This file stands in for creating the WIA
// automation classes by their CLSID (Marshal.GetTypeFromCLSID + Activator.CreateInstance aborts
// Mono): CreateInstance hands back the stand-in class of WiaStandInDevice.cs, wrapped the way a COM
// object behaves, i.e. it answers a cast to any interface whose IID (Guid attribute) it implements,
// also an interface another assembly declares under the same IID (embedded interop types).
using System;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;

namespace TorsaLio.Internal.WIA
{
	public static class WiaStandIn
	{
		public static readonly Guid CLSID_DeviceManager = new Guid("E1C5D730-7E97-4D8A-9E42-BBAE87C2059F");
		public static readonly Guid CLSID_CommonDialog = new Guid("850D1D11-70F3-4BE5-9A11-77AA6B2BB201");

		/// <summary>Creates the stand-in object registered under a WIA class ID.</summary>
		public static object CreateInstance(Guid clsid)
		{
			object target;
			if (clsid == CLSID_DeviceManager) target = new DeviceManagerClass();
			else if (clsid == CLSID_CommonDialog) target = new CommonDialogClass();
			else throw new COMException("Class not registered", unchecked((int)0x80040154));
			return new InterfaceProxy(target).GetTransparentProxy();
		}

		private sealed class InterfaceProxy : RealProxy, IRemotingTypeInfo
		{
			private readonly object m_Target;

			internal InterfaceProxy(object target) : base(target.GetType().GetInterfaces()[0])
			{
				m_Target = target;
			}

			public string TypeName
			{
				get { return m_Target.GetType().FullName; }
				set { }
			}

			public bool CanCastTo(Type fromType, object o)
			{
				return fromType.IsInstanceOfType(m_Target) || FindInterface(fromType) != null;
			}

			private Type FindInterface(Type t)
			{
				if (!t.IsInterface) return null;
				var g = (GuidAttribute)Attribute.GetCustomAttribute(t, typeof(GuidAttribute), false);
				if (g == null) return null;
				return m_Target.GetType().GetInterfaces().FirstOrDefault(i =>
				{
					var ig = (GuidAttribute)Attribute.GetCustomAttribute(i, typeof(GuidAttribute), false);
					return ig != null && new Guid(ig.Value) == new Guid(g.Value);
				});
			}

			public override IMessage Invoke(IMessage msg)
			{
				var call = (IMethodCallMessage)msg;
				var method = (MethodInfo)call.MethodBase;
				object[] args = call.Args;
				if (!method.DeclaringType.IsInstanceOfType(m_Target))
				{
					// A same-IID interface from another assembly: call the member of that name.
					Type own = FindInterface(method.DeclaringType);
					MethodInfo match = own?.GetMethods().FirstOrDefault(m => m.Name == method.Name && m.GetParameters().Length == args.Length);
					if (match == null)
						return new ReturnMessage(new COMException("No such interface supported", unchecked((int)0x80004002)), call);
					ParameterInfo[] ps = match.GetParameters();
					args = (object[])args.Clone();
					for (int i = 0; i < args.Length; i++)
						if (args[i] != null && ps[i].ParameterType.IsEnum && !ps[i].ParameterType.IsInstanceOfType(args[i]))
							args[i] = Enum.ToObject(ps[i].ParameterType, Convert.ToInt64(args[i]));
					method = match;
				}
				try
				{
					object ret = method.Invoke(m_Target, args);
					return new ReturnMessage(ret, null, 0, call.LogicalCallContext, call);
				}
				catch (TargetInvocationException e)
				{
					return new ReturnMessage(e.InnerException, call);
				}
			}
		}
	}
}
