using System;
using System.Runtime.Serialization;

namespace SourceCode.ProcessFlow2005.Runtime
{
	/// <summary>
	/// Mono's SOAP reader registers a DateTime field with the object manager without its
	/// serialization info, and the manager then fails to rebuild it. The value has already been
	/// read, so this surrogate, set on the reading formatter only, keeps it as it is. The selector
	/// also refuses the types that SoapTypeBinder does not admit.
	/// </summary>
	internal class DateTimeSurrogate : ISerializationSurrogate
	{
		internal static ISurrogateSelector Selector()
		{
			SurrogateSelector selector = new SoapTypeSelector();
			selector.AddSurrogate(typeof(DateTime), new StreamingContext(StreamingContextStates.All), new DateTimeSurrogate());
			return selector;
		}

		public void GetObjectData(object obj, SerializationInfo info, StreamingContext context)
		{
			throw new NotSupportedException();
		}

		public object SetObjectData(object obj, SerializationInfo info, StreamingContext context, ISurrogateSelector selector)
		{
			return obj;
		}
	}
}
