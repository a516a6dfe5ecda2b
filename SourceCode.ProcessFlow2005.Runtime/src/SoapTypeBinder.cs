using System;
using System.Collections;
using System.Globalization;
using System.Reflection;
using System.Runtime.Serialization;

namespace SourceCode.ProcessFlow2005.Runtime
{
	/// <summary>
	/// Set on the formatters that read a serialized process flow or member: it admits only the
	/// types such objects are made of (this assembly's own and the framework types they hold) and
	/// refuses any other before an object of it is made.
	/// </summary>
	internal class SoapTypeBinder : SerializationBinder
	{
		private static readonly Type[] mFrameworkTypes = new Type[] { typeof(string), typeof(DateTime), typeof(object[]), typeof(ArrayList), typeof(Hashtable), typeof(CaseInsensitiveComparer), typeof(CaseInsensitiveHashCodeProvider), typeof(CompareInfo), typeof(TextInfo) };

		internal static void Check(Type type, string typeName)
		{
			if (type == null || (type.Assembly != typeof(SoapTypeBinder).Assembly && !type.IsPrimitive && Array.IndexOf(mFrameworkTypes, type) < 0))
			{
				throw new SerializationException("The serialized data holds a type that is not part of a process flow: " + typeName);
			}
		}

		public override Type BindToType(string assemblyName, string typeName)
		{
			string simpleName = new AssemblyName(assemblyName).Name;
			Type type = null;
			if (simpleName == typeof(SoapTypeBinder).Assembly.GetName().Name)
			{
				type = typeof(SoapTypeBinder).Assembly.GetType(typeName);
			}
			else if (simpleName == typeof(object).Assembly.GetName().Name)
			{
				type = typeof(object).Assembly.GetType(typeName);
			}
			Check(type, typeName);
			return type;
		}
	}

	/// <summary>
	/// Mono's SOAP reader asks a binder only about the types that it names with their assembly,
	/// never about mscorlib's, but it asks its surrogate selector about every type; this selector
	/// puts the binder's question there.
	/// </summary>
	internal class SoapTypeSelector : SurrogateSelector
	{
		public override ISerializationSurrogate GetSurrogate(Type type, StreamingContext context, out ISurrogateSelector selector)
		{
			SoapTypeBinder.Check(type, type.FullName);
			return base.GetSurrogate(type, context, out selector);
		}
	}
}
