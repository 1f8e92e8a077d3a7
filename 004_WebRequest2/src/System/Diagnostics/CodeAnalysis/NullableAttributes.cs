/*
 * Declares the nullable-analysis attributes under the namespace and names the C# compiler looks
 * for, so the annotations take effect where the framework does not supply them. None of the types
 * has any behaviour of its own; only NotNullWhen and DoesNotReturnIf carry a value, the condition
 * the compiler reads.
 */
using System;

namespace System.Diagnostics.CodeAnalysis
{
[AttributeUsage(AttributeTargets.Method | AttributeTargets.Property | AttributeTargets.Field | AttributeTargets.Parameter | AttributeTargets.ReturnValue, AllowMultiple = true)]
	internal sealed class NotNullAttribute : Attribute
	{
	}

	[AttributeUsage(AttributeTargets.Parameter, AllowMultiple = false)]
	internal sealed class NotNullWhenAttribute : Attribute
	{
		/// <summary>
		/// returnValue is the method result under which the annotated parameter is known to be
		/// non-null, e.g. true for a TryGet-style out parameter.
		/// </summary>
		public NotNullWhenAttribute(bool returnValue)
		{
			ReturnValue = returnValue;
		}

		public bool ReturnValue { get; }
	}

	[AttributeUsage(AttributeTargets.Property | AttributeTargets.Field | AttributeTargets.Parameter | AttributeTargets.ReturnValue, Inherited = false)]
	internal sealed class MaybeNullAttribute : Attribute
	{
	}

	[AttributeUsage(AttributeTargets.Property | AttributeTargets.Field | AttributeTargets.Parameter, Inherited = false)]
	internal sealed class AllowNullAttribute : Attribute
	{
	}

	[AttributeUsage(AttributeTargets.Parameter, Inherited = false)]
	internal class DoesNotReturnIfAttribute : Attribute
	{
		/// <summary>
		/// parameterValue is the argument value for which the annotated method is treated as never
		/// returning.
		/// </summary>
		public DoesNotReturnIfAttribute(bool parameterValue)
		{
			ParameterValue = parameterValue;
		}

		public bool ParameterValue { get; }
	}
}
