''' <summary>
''' Reports lock changes through events and exposes how many locks are held.
''' </summary>
<System.CLSCompliant(True)>
Public Interface ISimpleReadWriteLockerEventTracker
  ''' <summary>
  ''' There is one event for each lock kind and direction. None of the events carries arguments.
  ''' </summary>
  Event LockedForReading()
  Event LockedForWriting()
  Event UnlockedForReading()
  Event UnlockedForWriting()

  ReadOnly Property ReadLockCount As Integer
                            ' except for upgrading the lock, the same
                            ' thread should not happen at the same 
                            ' time, so, when checking for upgrade mode,
                            ' that's the only spot we don't need to add 1
                            ' note that this is for all threads, so it should
                            ' only be used to know if all locks are gone--it 
                            ' should be masked with 'CanUpgradeLock' if 
                            ' we specifically need up grade information
  ReadOnly Property WriteLockCount As Integer ' although threads alleady in 
                            ' writelock are allowed to go into as many
                            ' writelocks as they like, they're only added
                            '  once to the WriteLockCount
End Interface
