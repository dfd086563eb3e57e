namespace GameLib.Mathematics {
	// JoystickDevice.cs and OneShotSound.cs import this namespace but use nothing from it;
	// this empty type only makes the namespace exist.
	static class NamespacePlaceholder {
	}
}
