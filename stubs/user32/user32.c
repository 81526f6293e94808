/* Stand-in for the Windows DLL user32, for the four calls that src/mdl_Globals.vb declares
 * (DisableCloseButton). Mono's X11 windows have no system menu, so there is nothing to remove:
 * GetSystemMenu gives no menu, a menu has no items, and RemoveMenu and DrawMenuBar change nothing.
 * Built as libuser32.so next to App.exe (src/App.vbproj), where Mono finds it first. */

void *GetSystemMenu(void *hWnd, int bRevert) { return 0; }

int GetMenuItemCount(void *hMenu) { return 0; }

void *RemoveMenu(void *hMenu, int nPosition, unsigned int wFlags) { return 0; }

int DrawMenuBar(void *hWnd) { return 0; }
