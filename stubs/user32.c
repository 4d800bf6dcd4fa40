/* A stand-in, written for this project, for the Windows library user32.dll: only
   RegisterWindowMessageA, which Global.vb declares. Built into libuser32.so, the name Mono looks
   up for Lib "user32". The same name, compared without regard to case, always gets the same id;
   new names get ids upward from 0xC000. */
#include <pthread.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char **names;
static unsigned count;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

unsigned RegisterWindowMessageA(const char *name)
{
    unsigned i;
    pthread_mutex_lock(&lock);
    for (i = 0; i < count && strcasecmp(names[i], name); i++)
        ;
    if (i == count) {
        names = realloc(names, (count + 1) * sizeof *names);
        names[count++] = strdup(name);
    }
    pthread_mutex_unlock(&lock);
    return 0xC000 + i;
}
