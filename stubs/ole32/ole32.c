/* Stand-in for Windows' ole32.dll, built as libole32.so so that EvdeRix runs under Mono on Linux.
   There is no COM here: CoRegisterMessageFilter keeps the message filter it is given, hands back
   the one it held before, and returns S_OK. */
typedef struct Unknown Unknown;
struct Unknown { struct { void *QueryInterface; unsigned (*AddRef)(Unknown *); unsigned (*Release)(Unknown *); } *vtbl; };

static Unknown *heldFilter;

int CoRegisterMessageFilter(Unknown *newFilter, Unknown **oldFilter)
{
    if (newFilter)
        newFilter->vtbl->AddRef(newFilter);
    if (oldFilter)
        *oldFilter = heldFilter;
    else if (heldFilter)
        heldFilter->vtbl->Release(heldFilter);
    heldFilter = newFilter;
    return 0;
}
