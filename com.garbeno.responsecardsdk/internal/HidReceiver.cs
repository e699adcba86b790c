/*
 * Runs one HID response-card receiver by queuing commands and running worker tasks over a single
 * device handle. Commands come from abstract, model-specific byte builders and are offered to
 * writeQueue. Worker tasks are started once: ReadRawMessages with rawQueue, one CreateReadMessage
 * and five ReadMessageParser tasks built by the subclass, WriteMessageRunnable with writeQueue,
 * and ListenerEventRunnable with responseQueue. setId, lockEvent, setChannelInternally and
 * setChannelInUse are the inbound hooks: they continue the start-up handshake or release a latch a
 * caller is waiting on. Shutdown is a chain in which each latch reaching zero moves receiverState
 * on, stopping the next pool, until close can finish on the device.
 */
using System;
using Object = java.lang.Object;
using Exception = java.lang.Exception;
using InterruptedException = java.lang.InterruptedException;

namespace com.garbeno.responsecardsdk.@internal
{
	
	[global::IKVM.Attributes.Implements(new string[] {"com.garbeno.responsecardsdk.receiver.Receiver", "com.garbeno.responsecardsdk.internal.MessageProperties"})]
	abstract internal class HidReceiver : java.lang.Object, com.garbeno.responsecardsdk.receiver.Receiver, MessageProperties
	{
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Private | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final)]
		private static org.slf4j.Logger LOGGER;
		// Number of ReadMessageParser tasks submitted in startThreads, and also the starting count
		// of readMessageParsersLatch, so the latch only opens after that many
		// decrementReadMessageParserLatch calls.
		private const int READ_QUEUE_POOL_SIZE = 5;
		// Pause in milliseconds between queued commands, but only for receivers where is02Receiver
		// returns true; waitIfRequired does nothing otherwise.
		private const int DEFAULT_WAIT_TIME_MILLIS = 10;
		// Upper bound in milliseconds that isChannelInUse waits for setChannelInUse before
		// returning whatever channelInUse holds, which is false if no answer came.
		private const int CHANNEL_IN_USE_TIMEOUT = 2000;
		// Upper bound in milliseconds that the constructor waits for setChannelInternally before
		// going on to initializeReceiverMode.
		private const int GET_CHANNEL_TIMEOUT = 6000;
		// threadPool runs the raw reader and the writer, createMessageThreadPool the single
		// CreateReadMessage task, parseMessageThreadPool the parsers, and responseThreadPool the
		// single listener task. They are kept separate so setReceiverState can shut down one stage
		// at a time.
		private java.util.concurrent.ExecutorService threadPool;
		private java.util.concurrent.ExecutorService createMessageThreadPool;
		private java.util.concurrent.ExecutorService parseMessageThreadPool;
		private java.util.concurrent.ExecutorService responseThreadPool;
		// Outgoing command bytes. Nearly every command method only offers here and returns;
		// WriteMessageRunnable does the device write later, so callers never block on the device.
		protected internal WriteQueue writeQueue;
		[global::IKVM.Attributes.Signature("Ljava/util/concurrent/BlockingQueue<Lcom/garbeno/responsecardsdk/internal/ReadMessag" +
			"e;>;")]
		protected internal java.util.concurrent.BlockingQueue readQueue;
		[global::IKVM.Attributes.Signature("Ljava/util/concurrent/BlockingQueue<[B>;")]
		protected internal java.util.concurrent.BlockingQueue rawQueue;
		[global::IKVM.Attributes.Signature("Ljava/util/concurrent/BlockingQueue<Lcom/garbeno/responsecardsdk/internal/ListenerEv" +
			"ent;>;")]
		protected internal java.util.concurrent.BlockingQueue responseQueue;
		// Opened by setChannelInternally and awaited by waitForChannel. It is created in
		// initialize before startThreads so that it exists before any task could report a channel.
		private java.util.concurrent.CountDownLatch setChannelLatch;
		private java.util.concurrent.CountDownLatch readMessageParsersLatch;
		// Starts at three in startThreads; ReadWriteLatchThread waits for it before shutting down
		// the parser pool.
		private java.util.concurrent.CountDownLatch readWriteLatch;
		// Counted down by responseThreadTerminated; close waits on it before it writes to the
		// device directly.
		private java.util.concurrent.CountDownLatch closeLatch;
		// A fresh one-count latch is made on each isChannelInUse call and opened by
		// setChannelInUse.
		private java.util.concurrent.CountDownLatch channelInUseLatch;
		// One permit with fair ordering, so readHidMessage and writeHidMessage never use hidDevice
		// at the same time, and waiting threads get the permit in arrival order.
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Private | global::IKVM.Attributes.Modifiers.Final)]
		private java.util.concurrent.Semaphore hidSemaphore;
		private string id;
		private com.codeminders.hidapi.HIDDevice hidDevice;
		private int channel;
		private string firmwareVersion;
		// These three are static, so one listener or setting is shared by every receiver instance;
		// sendListenerEvent locks on the class for the same reason.
		private static com.garbeno.responsecardsdk.presentation.PresentationListener presentationListener;
		private static com.garbeno.responsecardsdk.selfpaced.SelfPacedListener selfPacedListener;
		private static com.garbeno.responsecardsdk.selfpaced.SelfPacedSetting selfPacedSetting;
		protected internal Question question;
		// setReceiverState stops thread pools for DISCONNECTED and the two SHUTDOWN states; start
		// methods assign the field directly so no pool is touched.
		private ReceiverState receiverState;
		protected internal bool participantMessageEnabled;
		protected internal bool presenterCardEnabled;
		protected internal byte[] sessionId;
		// Written by setChannelInUse from another thread and read by isChannelInUse after its
		// latch wait.
		protected internal bool channelInUse;
		
		// Decides whether isChannelInUse is allowed; isChannelInUseSupported returns it as is.
		internal abstract bool isValidChannelCheckReceiver();
		
		// The get...Message builders below supply the model-specific command bytes; this class
		// only decides when and in what order they are queued.
		protected internal abstract byte[] getSetChannelMessage(int channel);
		
		protected internal abstract byte[] getDisableAllPresentationMessage();
		
		protected internal abstract byte[] getLockMessage();
		
		protected internal abstract byte[] getDeviceIdMessage();
		
		protected internal abstract CreateReadMessage getCreateReadMessage();
		
		protected internal abstract ReadMessageParser getReadMessageParser();
		
		protected internal abstract byte[] getStartPresentationMessage();
		
		protected internal abstract byte[] getUnlockMessage(byte[] deviceId);
		
		protected internal abstract byte[] getFirmwareVersionMessage();
		
		protected internal abstract byte[] getChannelMessage();
		
		protected internal abstract byte[] getEnableInvalidResponsesMessage();
		
		protected internal abstract byte[] getDisableInvalidResponsesMessage();
		
		protected internal abstract byte[] getPresentationModeMessage(byte mode, bool status);
		
		protected internal abstract byte[] getStartSelfPacedLoginsMessage();
		
		protected internal abstract byte[] getStartSelfPacedQuestionsMessage();
		
		protected internal abstract byte[] getStopSelfPacedQuestionsMessage();
		
		protected internal abstract byte[] getStopSelfPacedLoginsMessage();
		
		protected internal abstract byte[] getEnableParticipantMessagesMessage();
		
		protected internal abstract byte[] getEnableParticipantMessageXrMessage();
		
		protected internal abstract byte[] getDisableParticipantMessagesMessage();
		
		protected internal abstract byte[] getDisableParticipantMessageXrMessage();
		
		protected internal abstract byte[] getEnablePresenterCardMessage();
		
		protected internal abstract byte[] getDisablePresenterCardMessage();
		
		protected internal abstract byte[] getEnablePresentationLoginMessage();
		
		protected internal abstract byte[] getDisablePresentationLoginMessage();
		
		protected internal abstract byte[] getChannelInUseMessage(int channel);
		
		public abstract string getModel();
		
		protected internal abstract byte[] getStopPresentationMessage();
		
		internal abstract void setSeed(byte[] seed);

        // Tears down in stages. DISCONNECTED stops the reader, writer and message-creation tasks,
        // and closeLatch then blocks until responseThreadTerminated runs. Only after that are the
        // disable and lock commands written straight to hidDevice, because the writer task that
        // drains writeQueue has already been stopped. An InterruptedException or IOException is
        // logged; any steps after the one that threw are skipped.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 160, 74, 203, 107, 114, 104, 114, 104, 255, 10, 73, 226, 57, 129, 241, 69, 226, 61, 129, 145 })]
        internal virtual void close()
        {
            setReceiverState(ReceiverState.DISCONNECTED);
            try 
            {
                closeLatch.@await();
                hidDevice.write(getDisableAllPresentationMessage());
                waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
                hidDevice.write(getLockMessage());
                waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
                hidDevice.close();
            }
            catch (InterruptedException e)
            {
                HidReceiver.LOGGER.error(e.getMessage(), e);
            }
            catch (java.io.IOException e)
            {
                HidReceiver.LOGGER.error(e.getMessage(), e);
            }
        }

        [global::IKVM.Attributes.Throws(new string[] {"java.lang.InterruptedException"})]
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 162, 19, 109 })]
        internal virtual void acquireHidSemaphore()
        {
            hidSemaphore.acquire();
        }

        [global::IKVM.Attributes.LineNumberTable(new byte[] { 162, 24, 109 })]
        internal virtual void releaseHidSemaphore()
        {
            hidSemaphore.release();
        }

        // Throws ChannelCheckNotSupportedException when the model cannot check. Otherwise it
        // resets the answer to false, queues the query for chan, and blocks for up to 2000 ms, so
        // a missing reply reads as not in use.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 161, 171, 136, 171, 103, 140, 211, 255, 10, 69, 226, 61, 129, 177 })]
        internal virtual bool isChannelInUse(int chan)
        {
            if (!isValidChannelCheckReceiver())
            {
                throw new com.garbeno.responsecardsdk.receiver.ChannelCheckNotSupportedException();
            }
            // Both resets must come before the query is queued; otherwise a fast reply could be
            // overwritten or could count down an old latch.
            channelInUse = false;
            channelInUseLatch = new java.util.concurrent.CountDownLatch(1);
            writeQueue.offer(getChannelInUseMessage(chan));
            try 
            {
                // The boolean result of the timed await is ignored; a timeout and an interrupt
                // both fall through to the current channelInUse value.
                channelInUseLatch.@await(CHANNEL_IN_USE_TIMEOUT, java.util.concurrent.TimeUnit.MILLISECONDS);
            }
            catch (InterruptedException e)
            {
                HidReceiver.LOGGER.error(e.getMessage(), e);
            }
            return channelInUse;
        }

        public virtual int getChannel()
        {
            return channel;
        }

        // Sets the flag, then sends two enable commands, and for single-response multiple-choice
        // or true/false questions also the invalid-responses enable, with a pause after each on
        // receivers that need it.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 161, 106, 103, 114, 104, 114, 136, 136, 114, 138 })]
        internal virtual void enableParticipantMessages()
        {
            participantMessageEnabled = true;
            writeQueue.offer(getEnableParticipantMessagesMessage());
            waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
            writeQueue.offer(getEnableParticipantMessageXrMessage());
            waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
            // True only when a question is set and it is SingleResponseMultipleChoice or
            // TrueFalse.
            if (isEnableInvalidResponses())
            {
                writeQueue.offer(getEnableInvalidResponsesMessage());
                waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
            }
        }

        [global::IKVM.Attributes.LineNumberTable(new byte[] { 161, 121, 103, 114, 104, 114, 136, 136, 114, 138 })]
        internal virtual void disableParticipantMessages()
        {
            participantMessageEnabled = false;
            writeQueue.offer(getDisableParticipantMessagesMessage());
            waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
            writeQueue.offer(getDisableParticipantMessageXrMessage());
            waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
            if (isEnableInvalidResponses())
            {
                writeQueue.offer(getEnableInvalidResponsesMessage());
                waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
            }
        }

        [global::IKVM.Attributes.LineNumberTable(new byte[] { 161, 136, 103, 114, 106 })]
        internal virtual void enablePresenterCard()
        {
            presenterCardEnabled = true;
            writeQueue.offer(getEnablePresenterCardMessage());
            waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
        }

        [global::IKVM.Attributes.LineNumberTable(new byte[] { 161, 143, 103, 114, 106 })]
        internal virtual void disablePresenterCard()
        {
            presenterCardEnabled = false;
            writeQueue.offer(getDisablePresenterCardMessage());
            waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
        }

        // Stores the question, then queues one mode-on command per mode byte it reports. For a
        // question whose getModes returns three bytes, three commands are queued, with 30 ms of
        // pauses in all on receivers that pause.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 161, 5, 139, 135, 135, 136, 114, 138 })]
        internal virtual void startPresentation(Question question)
        {
            receiverState = ReceiverState.STARTED;
            this.question = question;
            setQuestionModes(true);
            if (isEnableInvalidResponses())
            {
                writeQueue.offer(getEnableInvalidResponsesMessage());
                waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
            }
        }

        // Does nothing when already STOPPED, so a repeated call sends no duplicate mode-off
        // commands. Otherwise it turns off each mode of the stored question, the same way
        // startPresentation turned them on.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 161, 20, 141, 135, 136, 114, 168, 141 })]
        internal virtual void stopPresentation()
        {
            if (receiverState != ReceiverState.STOPPED)
            {
                setQuestionModes(false);
                if (isEnableInvalidResponses())
                {
                    writeQueue.offer(getDisableInvalidResponsesMessage());
                    waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
                }
                setReceiverState(ReceiverState.STOPPED);
            }
        }

        // Clears the stored session id and the device login-status collection held by
        // PresentationLoginEvent before asking the receiver to accept logins, so earlier logins
        // are forgotten.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 161, 150, 103, 106, 114, 106 })]
        internal virtual void enablePresentationLogin()
        {
            sessionId = null;
            PresentationLoginEvent.getDeviceLoginStatus().clear();
            writeQueue.offer(getEnablePresentationLoginMessage());
            waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
        }

        [global::IKVM.Attributes.LineNumberTable(new byte[] { 161, 158, 103, 114, 106 })]
        internal virtual void disablePresentationLogin()
        {
            sessionId = null;
            writeQueue.offer(getDisablePresentationLoginMessage());
            waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
        }

        internal static void setPresentationListener(com.garbeno.responsecardsdk.presentation.PresentationListener listener)
        {
            presentationListener = listener;
        }

        internal static void setSelfPacedSetting(com.garbeno.responsecardsdk.selfpaced.SelfPacedSetting setting)
        {
            selfPacedSetting = setting;
        }

        // Sets STARTED, which startSelfPacedQuestions requires before it sends anything.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 161, 59, 107, 114, 106 })]
        internal virtual void startSelfPacedLogins()
        {
            receiverState = ReceiverState.STARTED;
            writeQueue.offer(getStartSelfPacedLoginsMessage());
            waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
        }

        [global::IKVM.Attributes.LineNumberTable(new byte[] { 161, 66, 141, 114, 138 })]
        internal virtual void startSelfPacedQuestions()
        {
            // Questions can only start after startSelfPacedLogins or the constructor has left the
            // state at STARTED; in any other state the call is silently ignored.
            if (receiverState == ReceiverState.STARTED)
            {
                writeQueue.offer(getStartSelfPacedQuestionsMessage());
                waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
            }
        }

        [global::IKVM.Attributes.LineNumberTable(new byte[] { 161, 75, 114, 106 })]
        internal virtual void stopSelfPacedQuestions()
        {
            writeQueue.offer(getStopSelfPacedQuestionsMessage());
            waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
        }

        // Guarded like stopPresentation: in the STOPPED state no stop command is queued.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 161, 81, 141, 114, 104, 141 })]
        internal virtual void stopSelfPacedLogins()
        {
            if (receiverState != ReceiverState.STOPPED)
            {
                writeQueue.offer(getStopSelfPacedLoginsMessage());
                waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
                setReceiverState(ReceiverState.STOPPED);
            }
        }

        internal static void setSelfPacedListener(com.garbeno.responsecardsdk.selfpaced.SelfPacedListener listener)
        {
            selfPacedListener = listener;
        }

        internal virtual ReceiverState getReceiverState()
        {
            return receiverState;
        }

        // Synchronized on the instance; readWriteLatch must already exist, which holds once
        // startThreads has run in the constructor.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 160, 102, 109 })]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        internal virtual void decrementReadWriteLatch()
        {
            readWriteLatch.countDown();
        }

        // The order matters. The queues must exist before the tasks that take them are submitted,
        // and setChannelLatch must exist before any task can call setChannelInternally.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 160, 117, 102, 134, 140, 104 })]
        private void initialize()
        {
            initializeQueues();
            initializeThreadPools();
            setChannelLatch = new java.util.concurrent.CountDownLatch(1);
            startThreads();
        }

        // Only queues the lock and device-id requests. The rest of the handshake is continued by
        // setId when the id arrives.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 160, 127, 102, 114 })]
        private void open()
        {
            @lock();
            writeQueue.offer(getDeviceIdMessage());
        }

        // Waits up to 6000 ms; if no channel is reported, construction goes on with channel still
        // 0. An interrupt is only logged at debug level.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 160, 135, 255, 10, 69, 226, 61, 129, 145 })]
        private void waitForChannel()
        {
            try 
            {
                setChannelLatch.@await(GET_CHANNEL_TIMEOUT, java.util.concurrent.TimeUnit.MILLISECONDS);
            }
            catch (InterruptedException e)
            {
                HidReceiver.LOGGER.debug(e.getMessage(), e);
            }
        }

        [global::IKVM.Attributes.LineNumberTable(new byte[] { 160, 153, 107, 107, 107, 107 })]
        private void initializeQueues()
        {
            writeQueue = new WriteQueue();
            readQueue = new java.util.concurrent.LinkedBlockingQueue();
            rawQueue = new java.util.concurrent.LinkedBlockingQueue();
            responseQueue = new java.util.concurrent.LinkedBlockingQueue();
        }

        // The message-creation and response stages each run on a single thread, which keeps their
        // work in submission order. Reading, writing and parsing use cached pools.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 160, 145, 107, 108, 107, 108 })]
        private void initializeThreadPools()
        {
            threadPool = java.util.concurrent.Executors.newCachedThreadPool();
            createMessageThreadPool = java.util.concurrent.Executors.newFixedThreadPool(1);
            parseMessageThreadPool = java.util.concurrent.Executors.newCachedThreadPool();
            responseThreadPool = java.util.concurrent.Executors.newFixedThreadPool(1);
        }

        // Each watcher thread is started right after its latch is created and before the tasks
        // that count it down are submitted, so neither latch is read before it exists.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 160, 161, 140, 108, 140, 125, 146, 108, 140, 134, 18, 230, 69, 125, 125 })]
        private void startThreads()
        {
            closeLatch = new java.util.concurrent.CountDownLatch(1);
            // Three counts; once decrementReadWriteLatch has been called three times,
            // ReadWriteLatchThread moves the state to SHUTDOWN_READ_MESSAGE_PARSER_THREADS.
            readWriteLatch = new java.util.concurrent.CountDownLatch(3);
            new HidReceiver.ReadWriteLatchThread(this).start();
            threadPool.submit(new ReadRawMessages(rawQueue, this));
            createMessageThreadPool.submit(getCreateReadMessage());
            // One count per parser submitted below.
            readMessageParsersLatch = new java.util.concurrent.CountDownLatch(READ_QUEUE_POOL_SIZE);
            new HidReceiver.ReadMessageParserLatchThread(this).start();
            {
                for (int i = 0; i < READ_QUEUE_POOL_SIZE; i++)
                {
                    parseMessageThreadPool.submit(getReadMessageParser());
                }
            }
            threadPool.submit(new WriteMessageRunnable(writeQueue, this));
            responseThreadPool.submit(new ListenerEventRunnable(this, responseQueue));
        }

        [global::IKVM.Attributes.LineNumberTable(new byte[] { 160, 191, 114 })]
        private void @lock()
        {
            writeQueue.offer(getLockMessage());
        }

        // Decodes the stored hex id into bytes for the unlock command; for example "0A1B" becomes
        // {0x0A, 0x1B}. If decoding throws DecoderException, for example on an odd length or a
        // non-hex character, it is logged and no unlock command is queued.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 160, 198, 127, 3, 136, 104, 255, 5, 74, 226, 57, 129, 255, 11, 69, 226, 61, 129, 145 })]
        private void unlock()
        {
            try 
            {
                writeQueue.offer(getUnlockMessage(org.apache.commons.codec.binary.Hex.decodeHex(id.ToCharArray())));
                // For receivers that pause, version and channel are requested here right after
                // unlock, after a 10 ms sleep. Other receivers request them from lockEvent once an
                // unlocked status is reported.
                if (is02Receiver())
                {
                    java.lang.Thread.sleep(DEFAULT_WAIT_TIME_MILLIS);
                    getVersionAndChannel();
                }
            }
        	catch (org.apache.commons.codec.DecoderException e)
            {
                HidReceiver.LOGGER.error("Unable to decode hex device id to byte array. ID: " + id, e);
            }
        	catch (InterruptedException e)
            {
                HidReceiver.LOGGER.info(e.getMessage(), e);
            }
        }

        // Always stores the new state. Only DISCONNECTED, SHUTDOWN_READ_MESSAGE_PARSER_THREADS and
        // SHUTDOWN_RESPONSE_QUEUE_THREAD also interrupt a pool through shutdownNow; each of these
        // three stops a different pool, and together they step the shutdown chain.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 105, 103, 191, 2, 108, 108, 130, 108, 130, 172 })]
        internal virtual void setReceiverState(ReceiverState receiverState)
        {
            this.receiverState = receiverState;
            if (receiverState == ReceiverState.DISCONNECTED)
            {
                threadPool.shutdownNow();
                createMessageThreadPool.shutdownNow();
            }
            else if (receiverState == ReceiverState.SHUTDOWN_READ_MESSAGE_PARSER_THREADS)
            {
                parseMessageThreadPool.shutdownNow();
            }
            else if (receiverState == ReceiverState.SHUTDOWN_RESPONSE_QUEUE_THREAD)
            {
                responseThreadPool.shutdownNow();
            }
        }

        // Sleeps on the calling thread, not the writer, so the pause spaces out the moments at
        // which commands are queued. An interrupt ends the pause early and is logged at debug
        // level.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 161, 205, 200, 249, 69, 226, 61, 129, 177 })]
        private void waitIfRequired(int waitTime)
        {
            if (is02Receiver())
            {
                try 
                {
                    java.lang.Thread.sleep(waitTime);
                }
                catch (InterruptedException e)
                {
                    HidReceiver.LOGGER.debug(e.getMessage(), e);
                }
            }
        }

        // The base class returns false, so no pauses happen unless a subclass overrides this.
        protected internal virtual bool is02Receiver()
        {
            return false;
        }

        // Queues the firmware-version and channel requests; the channel reply is what lets
        // waitForChannel return early.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 160, 226, 114, 104, 114 })]
        private void getVersionAndChannel()
        {
            writeQueue.offer(getFirmwareVersionMessage());
            waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
            writeQueue.offer(getChannelMessage());
        }

        // With no question stored, nothing is sent. Each mode byte gets its own command with the
        // same on/off status.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 159, 41, 130, 136, 108, 147, 117, 232, 61, 232, 70 })]
        private void setQuestionModes(bool status)
        {
            if (question != null)
            {
                byte[] modes = question.getModes();
                for (int i = 0; i < modes.Length; i++)
                {
                    writeQueue.offer(getPresentationModeMessage(modes[i], status));
                    waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
                }
            }
        }

        [global::IKVM.Attributes.LineNumberTable((ushort)590)]
        private bool isEnableInvalidResponses()
        {
            return question != null && (question is com.garbeno.responsecardsdk.question.SingleResponseMultipleChoice || question is com.garbeno.responsecardsdk.question.TrueFalse);
        }

        // Blocks until the handshake finishes or the channel wait times out: set up queues and
        // threads, lock and ask for the id, wait up to 6000 ms for a channel, then reset
        // presentation mode. The semaphore is created before initialize, because started tasks may
        // read from or write to the device at once.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 40, 232, 15, 237, 74, 107, 103, 231, 102, 103, 102, 102, 102, 104 })]
        protected internal HidReceiver(com.codeminders.hidapi.HIDDevice hidDevice) : base()
        {
            receiverState = ReceiverState.STARTED;
            participantMessageEnabled = false;
            presenterCardEnabled = false;
            hidSemaphore = new java.util.concurrent.Semaphore(1, true);
            this.hidDevice = hidDevice;
            initialize();
            open();
            // Must come after open, since the channel is only requested once the id has arrived
            // and the unlock step has run.
            waitForChannel();
            initializeReceiverMode();
        }

        // Disables every presentation mode first and then starts presentation, so the receiver
        // begins from a known mode.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 160, 183, 114, 104, 114, 106 })]
        private void initializeReceiverMode()
        {
            writeQueue.offer(getDisableAllPresentationMessage());
            waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
            writeQueue.offer(getStartPresentationMessage());
            waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
        }

        public virtual string getFirmwareVersion()
        {
            return firmwareVersion;
        }

        /// <summary>
        /// Compares dotted firmware versions part by part as numbers, so "0.10.0" comes after
        /// "0.3.4"; a missing part counts as 0.
        /// </summary>
        internal static int compareFirmwareVersions(string version, string other)
        {
            string[] parts = version.Split('.'), otherParts = other.Split('.');
            // The loop runs to the longer length, so "1.2" against "1.2.0" compares 0 with 0 at
            // the end and returns 0. For "2.1" against "2.0.9", the second parts 1 and 0 differ
            // and the result is positive. A part such as "2b" makes int.Parse throw
            // FormatException.
            for (int i = 0; i < parts.Length || i < otherParts.Length; i++)
            {
                int part = i < parts.Length ? int.Parse(parts[i]) : 0, otherPart = i < otherParts.Length ? int.Parse(otherParts[i]) : 0;
                if (part != otherPart)
                {
                    return part.CompareTo(otherPart);
                }
            }
            return 0;
        }

        [global::IKVM.Attributes.LineNumberTable(new byte[] { 55, 127, 5, 103 })]
        internal virtual void setFirmwareVersion(string firmwareVersion)
        {
            HidReceiver.LOGGER.info("FirmwareVersion: " + firmwareVersion);
            this.firmwareVersion = firmwareVersion;
        }

        public virtual string getId()
        {
            return id;
        }

        [global::IKVM.Attributes.LineNumberTable(new byte[] { 66, 127, 5, 108, 104 })]
        internal virtual void setId(string id)
        {
            HidReceiver.LOGGER.info("Receiver ID: " + id);
            // The id is stored in upper case; unlock runs at once, so the unlock command is queued
            // as soon as the id is known.
            this.id = id.ToUpper();
            unlock();
        }

        // Only channels 1 to 82 inclusive are accepted, so 0 or 83 throws. The field is updated as
        // soon as the command is queued, without waiting for the receiver to confirm.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 78, 137, 144, 115, 103 })]
        public virtual void setChannel(int channel)
        {
            if (channel < 1 || channel > 82)
            {
                throw new java.lang.IllegalArgumentException("Channel number must be between 1 and 82");
            }
            writeQueue.offer(getSetChannelMessage(channel));
            this.channel = channel;
        }

        // Called with the channel the receiver reports; counting the latch down releases
        // waitForChannel. Later calls do not change the latch, which stays at zero.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 88, 127, 5, 103, 109 })]
        internal virtual void setChannelInternally(int channel)
        {
            HidReceiver.LOGGER.info("CHANNEL: " + channel);
            this.channel = channel;
            setChannelLatch.countDown();
        }

        internal virtual bool isQuestion()
        {
            return question != null;
        }

        internal virtual bool isParticipantMessageEnabled()
        {
            return participantMessageEnabled;
        }

        internal virtual bool isPresenterCardEnabled()
        {
            return presenterCardEnabled;
        }

        protected internal virtual byte[] getSessionId()
        {
            return sessionId;
        }

        [global::IKVM.Attributes.LineNumberTable(new byte[] { 160, 97, 109 })]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        internal virtual void decrementReadMessageParserLatch()
        {
            readMessageParsersLatch.countDown();
        }

        internal virtual Question getQuestion()
        {
            return question;
        }

        // Static and locked on the class, so events from all receiver instances reach the shared
        // listeners one at a time.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 159, 86, 140, 102 })]
        [global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Synchronized)]
        internal static void sendListenerEvent(com.garbeno.responsecardsdk.@internal.ListenerEvent listenerEvent)
        {
            lock (ikvm.@internal.ClassLiteral<com.garbeno.responsecardsdk.@internal.HidReceiver>.Value)
            {
                listenerEvent.send();
            }
        }

        // An unlocked status triggers the firmware-version and channel requests; a locked status
        // is only logged.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 159, 60, 162, 127, 5, 131, 136 })]
        internal virtual void lockEvent(bool locked)
        {
            HidReceiver.LOGGER.info("LOCKED: " + (locked ? "true" : "false"));
            if (!locked)
            {
                getVersionAndChannel();
            }
        }

        [global::IKVM.Attributes.LineNumberTable(new byte[] { 160, 238, 109 })]
        internal virtual void queueListenerEvent(com.garbeno.responsecardsdk.@internal.ListenerEvent listenerEvent)
        {
            responseQueue.offer(listenerEvent);
        }

        // Attaches the current shared self-paced setting before queuing, so the event carries
        // whatever setting was in force when it was queued.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 160, 243, 107, 109 })]
        internal virtual void queueSelfPacedEvent(SelfPacedEvent selfPacedEvent)
        {
            selfPacedEvent.setSelfPacedSetting(selfPacedSetting);
            responseQueue.offer(selfPacedEvent);
        }

        // The same queue-then-pause step the command methods use, for bytes built outside this
        // class.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 160, 249, 109, 106 })]
        internal virtual void queueWriteMessage(byte[] message)
        {
            writeQueue.offer(message);
            waitIfRequired(DEFAULT_WAIT_TIME_MILLIS);
        }

        // The last link in the shutdown chain: it releases close and sets STOPPED, which shuts
        // down no pool.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 160, 255, 107, 109 })]
        internal virtual void responseThreadTerminated()
        {
            closeLatch.countDown();
            setReceiverState(ReceiverState.STOPPED);
        }

        internal static com.garbeno.responsecardsdk.presentation.PresentationListener getPresentationListener()
        {
            return presentationListener;
        }

        internal static com.garbeno.responsecardsdk.selfpaced.SelfPacedListener getSelfPacedListener()
        {
            return selfPacedListener;
        }

        // Stores the answer before counting down, so isChannelInUse sees the new value once its
        // await returns.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 159, 9, 162, 103, 109 })]
        internal virtual void setChannelInUse(bool channelInUse)
        {
            this.channelInUse = channelInUse;
            channelInUseLatch.countDown();
        }

        // Asks about the current channel field, which is 0 if no channel was ever reported or set;
        // it throws like isChannelInUse when checking is unsupported.
        [global::IKVM.Attributes.LineNumberTable((ushort)565)]
        public virtual bool isCurrentChannelInUse()
        {
            return isChannelInUse(channel);
        }

        [global::IKVM.Attributes.LineNumberTable((ushort)570)]
        public virtual bool isChannelInUseSupported()
        {
            return isValidChannelCheckReceiver();
        }

        // Holds the device permit for the whole read, so a pending write waits until the read
        // returns. The return value is the count from readTimeout. The permit is released in
        // finally even when IOException is thrown.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 161, 242, 130, 198, 107, 210, 73, 98, 130 })]
        [global::IKVM.Attributes.Throws(new string[] {"java.io.IOException", "java.lang.InterruptedException"})]
        internal virtual int readHidMessage(byte[] usbByteArray, int hidPacketSize)
        {
            acquireHidSemaphore();
            try 
            {
                hidDevice.enableBlocking();
                return hidDevice.readTimeout(usbByteArray, hidPacketSize);
            }
            finally 
            {
                releaseHidSemaphore();
            }
        }

        // Waits for the same permit as readHidMessage and releases it in finally whether or not
        // the write throws.
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 162, 5, 198, 209, 73, 98, 98 })]
        [global::IKVM.Attributes.Throws(new string[] {"java.io.IOException", "java.lang.InterruptedException"})]
        internal virtual void writeHidMessage(byte[] outBuf)
        {
            acquireHidSemaphore();
            try 
            {
                hidDevice.write(outBuf);
            }
            finally 
            {
                releaseHidSemaphore();
            }
        }

        [global::IKVM.Attributes.LineNumberTable(20)]
        static HidReceiver()
        {
            HidReceiver.LOGGER = org.slf4j.LoggerFactory.getLogger(ikvm.@internal.ClassLiteral<com.garbeno.responsecardsdk.@internal.HidReceiver>.Value);
        }

        // Waits for all parser counts and then sets SHUTDOWN_RESPONSE_QUEUE_THREAD, which stops
        // the response pool. An interrupt also leads to that state change, since the state is set
        // after the catch.
        [global::IKVM.Attributes.InnerClass(null, global::IKVM.Attributes.Modifiers.Private)]
        [global::IKVM.Attributes.SourceFile("HidReceiver.java")]
        [global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Super)]
        internal sealed class ReadMessageParserLatchThread : java.lang.Thread
        {

            [global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Final | global::IKVM.Attributes.Modifiers.Synthetic)]
            internal com.garbeno.responsecardsdk.@internal.HidReceiver receiver;

            [global::IKVM.Attributes.LineNumberTable((ushort)593)]
            internal ReadMessageParserLatchThread(com.garbeno.responsecardsdk.@internal.HidReceiver receiver) : base()
            {
                this.receiver = receiver;
            }

            [global::IKVM.Attributes.LineNumberTable(new byte[] { 161, 230, 255, 3, 69, 226, 61, 129, 145, 112 })]
            public override void run()
            {
                try 
                {
                    receiver.readMessageParsersLatch.@await();
                }
                catch (InterruptedException e)
                {
                    HidReceiver.LOGGER.debug(e.getMessage(), e);
                }
                receiver.setReceiverState(com.garbeno.responsecardsdk.@internal.ReceiverState.SHUTDOWN_RESPONSE_QUEUE_THREAD);
            }

        }

        // Waits for three read/write counts and then sets SHUTDOWN_READ_MESSAGE_PARSER_THREADS,
        // which stops the parser pool. An interrupt also moves the chain on, since the state is
        // set after the catch.
        [global::IKVM.Attributes.InnerClass(null, global::IKVM.Attributes.Modifiers.Private)]
        [global::IKVM.Attributes.SourceFile("HidReceiver.java")]
        [global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Super)]
        internal sealed class ReadWriteLatchThread : java.lang.Thread
        {

            [global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Final | global::IKVM.Attributes.Modifiers.Synthetic)]
            internal com.garbeno.responsecardsdk.@internal.HidReceiver receiver;

            [global::IKVM.Attributes.LineNumberTable((ushort)653)]
            internal ReadWriteLatchThread(com.garbeno.responsecardsdk.@internal.HidReceiver receiver) : base()
            {
                this.receiver = receiver;
            }

            [global::IKVM.Attributes.LineNumberTable(new byte[] { 162, 34, 255, 3, 69, 226, 61, 129, 145, 112 })]
            public override void run()
            {
                try 
                {
                    receiver.readWriteLatch.@await();
                }
                catch (InterruptedException e)
                {
                    HidReceiver.LOGGER.debug(e.getMessage(), e);
                }
                receiver.setReceiverState(com.garbeno.responsecardsdk.@internal.ReceiverState.SHUTDOWN_READ_MESSAGE_PARSER_THREADS);
            }

        }

    }
}
