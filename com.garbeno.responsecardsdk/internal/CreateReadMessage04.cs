/*
 * Declares a sealed reader that adds no behaviour: its constructor passes both queues and the
 * receiver to the base, and its static setup runs the base's, so all splitting, joining and
 * offering of packets is inherited unchanged.
 */
namespace com.garbeno.responsecardsdk.@internal
{
	using global::System.Runtime.CompilerServices;
	using global::IKVM.Attributes;
	using global::java.util.concurrent;

	[Modifiers(Modifiers.Super)]
	internal sealed class CreateReadMessage04 : global::com.garbeno.responsecardsdk.@internal.CreateReadMessage03
	{
		
		[MethodImpl(MethodImplOptions.NoInlining)]
		[SpecialName]
		public static new void initializeClass()
		{
		}
		
		[MethodImpl(MethodImplOptions.NoInlining)]
		[Signature("(Ljava/util/concurrent/BlockingQueue<[B>;Ljava/util/concurrent/BlockingQueue<Lcom/tur" +
			"ningtech/responsecardsdk/internal/ReadMessage;>;Lcom/garbeno/responsecardsdk" +
			"/internal/HidReceiver;)V")]
		[LineNumberTable(new byte[] {
			159, 151, 107
		})]
		internal CreateReadMessage04(BlockingQueue rawMessageQueue, BlockingQueue readMessageQueue, HidReceiver receiver)
			: base(rawMessageQueue, readMessageQueue, receiver)
		{
		}
		
		[HideFromJava]
		static CreateReadMessage04()
		{
			// Calling this empty method makes the base static constructor, which creates its
			// logger, run first.
			CreateReadMessage03.initializeClass();
		}
	}
}
