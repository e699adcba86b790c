/*
 * Abstract base for questions that Jackson serializes with the concrete class name stored in an
 * "@class" property, which lets deserialization rebuild the right subclass; each subclass supplies
 * its mode bytes and a single byte value.
 */
using com.fasterxml.jackson.annotation;
using java.lang;
using com.garbeno.responsecardsdk.@internal;
namespace com.garbeno.responsecardsdk.@internal
{
	[global::com.fasterxml.jackson.annotation.JsonTypeInfo(use = global::com.fasterxml.jackson.annotation.JsonTypeInfo.Id.CLASS, include = global::com.fasterxml.jackson.annotation.JsonTypeInfo.As.PROPERTY, property = "@class")]
	public abstract class Question : Object
	{
		protected internal abstract byte[] getModes();

		protected internal abstract byte getByteValue();

		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(11)]
		public Question()
		{
		}
	}
}
