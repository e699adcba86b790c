/*
 * Mutable fluent builder that is also the PresentationSetting it produces. Its setters store a
 * listener and a receiver list and return the same object for chaining. build hands back this
 * instance rather than a snapshot.
 */
namespace com.garbeno.responsecardsdk.presentation
{
	
	[global::IKVM.Attributes.Implements(new string[] { "com.garbeno.responsecardsdk.presentation.PresentationSetting" })]
	public class PresentationSettingBuilder : global::java.lang.Object, PresentationSetting
	{
		private PresentationListener presentationListener;
		// The list is stored by reference, not copied, and stays null until setReceivers is
		// called.
		[global::IKVM.Attributes.Signature("Ljava/util/List<Lcom/garbeno/responsecardsdk/receiver/Receiver;>;")]
		private global::java.util.List receivers;
		
		
		
		
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(12)]
		public PresentationSettingBuilder()
		{
		}
		
		// Returns this object, so setter calls made after build still change the setting already
		// returned.
		public virtual PresentationSetting build()
		{
			return this;
		}
		
		public virtual PresentationSettingBuilder setPresentationListener(PresentationListener presentationListener)
		{
			this.presentationListener = presentationListener;
			return this;
		}
		
		[global::IKVM.Attributes.Signature("(Ljava/util/List<Lcom/garbeno/responsecardsdk/receiver/Receiver;>;)Lcom/garbeno/responsecardsdk/presentation/PresentationSettingBuilder;")]
		public virtual PresentationSettingBuilder setReceivers(global::java.util.List receivers)
		{
			this.receivers = receivers;
			return this;
		}
		
		// Null if setPresentationListener was never called.
		public virtual PresentationListener getPresentationListener()
		{
			return presentationListener;
		}

        [global::IKVM.Attributes.Signature("()Ljava/util/List<Lcom/garbeno/responsecardsdk/receiver/Receiver;>;")]
		public virtual global::java.util.List getReceivers()
		{
			return receivers;
		}
	}
}
