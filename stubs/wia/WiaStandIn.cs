// STAND-IN: there is no WIA service and no COM here. WiaStandIn.dll stands for the WIA service: a
// program loads it, and where there is no COM the library creates the loaded class that carries the
// class ID it asks for (WiaDeviceManager, WiaCommonDialog below). Creating one hands back the
// stand-in object of WiaStandInDevice.cs wrapped the way a COM object behaves, i.e. it answers a
// cast to any interface whose IID (Guid attribute) it implements, also an interface another
// assembly declares under the same IID (embedded interop types).
using System;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Activation;
using System.Runtime.Remoting.Proxies;
using System.Runtime.Remoting.Services;

namespace WiaStandIn
{
	[Guid("E1C5D730-7E97-4D8A-9E42-BBAE87C2059F"), ComObject(typeof(DeviceManagerClass))]
	public sealed class WiaDeviceManager : ContextBoundObject { }

	[Guid("850D1D11-70F3-4BE5-9A11-77AA6B2BB201"), ComObject(typeof(CommonDialogClass))]
	public sealed class WiaCommonDialog : ContextBoundObject { }

	/// <summary>Creating a class marked with it gives a new object of the named class, wrapped.</summary>
	[AttributeUsage(AttributeTargets.Class)]
	internal sealed class ComObjectAttribute : ProxyAttribute
	{
		private readonly Type m_Class;

		internal ComObjectAttribute(Type cls) { m_Class = cls; }

		public override MarshalByRefObject CreateInstance(Type serverType)
		{
			return (MarshalByRefObject)new InterfaceProxy(serverType, Activator.CreateInstance(m_Class, true)).GetTransparentProxy();
		}

		private sealed class InterfaceProxy : RealProxy, IRemotingTypeInfo
		{
			private readonly object m_Target;

			internal InterfaceProxy(Type serverType, object target) : base(serverType)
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
				// The created class's own constructor: the wrapped object is already made.
				var construct = msg as IConstructionCallMessage;
				if (construct != null) return EnterpriseServicesHelper.CreateConstructionReturnMessage(construct, (MarshalByRefObject)GetTransparentProxy());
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
