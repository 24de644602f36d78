/*
 * Stand-in for the text-to-speech engine library dftts.dll, which this machine cannot have.
 * It is not a speech engine and has no sound card behind it: a voice "loads" when its DB folder
 * exists, speaking walks the words of the text (about 300 ms each) and posts a WIN_SPEAK_MSG to
 * the caller's window for each, and export writes a WAV file with a plain tone for each word.
 * Results are the ordinals of the return-value enums declared in src/Form1.vb.
 *
 * Build: gcc -shared -fPIC -o stubs/libdftts.so stubs/dftts.c -ldl -lpthread -lm
 * Mono finds it for DllImport("dftts.dll") through LD_LIBRARY_PATH=stubs. The path prefix "C:"
 * stands for the folder named by the environment variable DFTTS_DRIVE_C.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <math.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>

#define NUM_VOICES 12
#define WORD_MS 300
#define WM_USER 0x400
#define WIN_SPEAK_MSG (WM_USER + 0x3047)
#define WIN_EXPORT_MSG (WM_USER + 0x3048)

/* Ordinals of the enums in Form1.vb */
#define NEOSPEECHVOICETEXT 0
#define DFTTS_TEXT_TYPE_XML 1
#define INIT_DFTTS_ENGINE_SUCCESS 0
#define INIT_DFTTS_ENGINE_ERROR_DB_SPEECH_DB_FAIL 9
#define GET_DFTTS_VI_SUCCESS 0
#define GET_DFTTS_VI_NO_MORE_ITEMS 1
#define UNINIT_DFTTS_ENGINE_SUCCESS 0
#define DFTTS_SPEAK_SUCCESS 0
#define DFTTS_SPEAK_ERROR_TEXT_ZERO_LEN 3
#define DFTTS_SPEAK_ERROR_INVALID_VOICE 13
#define DFTTS_SPEAK_ERROR_ALREADYPLAYING 87
#define DFTTS_EXPORT_SUCCESS 0
#define DFTTS_EXPORT_ERROR_FORMAT_NOT_SUPPORTED 1
#define DFTTS_EXPORT_ERROR_TEXT_ZERO_LEN 4
#define DFTTS_EXPORT_ERROR_GEN_FILE_FAIL 6
#define DFTTS_EXPORT_ERROR_INVALID_VOICE 16
#define DFTTS_PAUSE_SUCCESS 0
#define DFTTS_PAUSE_ERROR_OBJECT_NOT_FOUND 5
#define DFTTS_RESUME_SUCCESS 0
#define DFTTS_RESUME_ERROR_NOTHING_TO_RESUME 96
#define DFTTS_STOP_SUCCESS 0

/* The voice slots, in the order of InitDFTTSEngineEx3's DB folder parameters (Kate to Dayoung);
 * language = sublanguage << 10 | primary language. */
static const struct { const char *name; int id; int lang; } slots[NUM_VOICES] = {
    {"Kate", 0, 0x409}, {"Paul", 1, 0x409}, {"Miyu", 0, 0x411}, {"Show", 1, 0x411},
    {"Misaki", 2, 0x411}, {"Lily", 0, 0x804}, {"Wang", 1, 0x804}, {"Junwoo", 3, 0x412},
    {"Sujin", 8, 0x412}, {"Yumi", 10, 0x412}, {"Gyuri", 11, 0x412}, {"Dayoung", 12, 0x412}};

static int loaded[NUM_VOICES];
static void *owner_window;

/* The one speech that can be going on. */
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t changed = PTHREAD_COND_INITIALIZER;
static pthread_t speech_thread;
static int have_thread, speaking, paused, stopping;
static struct speech { void *hwnd; int vet, lang, count; int *starts, *ends; } speech;

/* Mono's embedding API, from the process that loaded this library (NULL outside Mono). */
static void *mono(const char *name)
{
    return dlsym(RTLD_DEFAULT, name);
}

/* Attaches the calling thread to Mono's root domain; true when running under Mono. */
static int attach_thread(void)
{
    void *(*get_root_domain)(void) = mono("mono_get_root_domain");
    void *(*thread_attach)(void *) = mono("mono_thread_attach");
    if (!get_root_domain || !thread_attach)
        return 0;
    thread_attach(get_root_domain());
    return 1;
}

/* Posts a window message as Mono's own PostMessage does: handles belong to Mono's window system. */
static void post_message(void *hwnd, int msg, intptr_t wparam, intptr_t lparam)
{
    void *(*load_assembly)(const char *, int *) = mono("mono_assembly_load_with_partial_name");
    void *(*get_image)(void *) = mono("mono_assembly_get_image");
    void *(*class_from_name)(void *, const char *, const char *) = mono("mono_class_from_name");
    void *(*get_method)(void *, const char *, int) = mono("mono_class_get_method_from_name");
    void *(*runtime_invoke)(void *, void *, void **, void **) = mono("mono_runtime_invoke");
    if (!attach_thread() || !load_assembly || !get_image || !class_from_name || !get_method || !runtime_invoke)
        return;
    void *assembly = load_assembly("System.Windows.Forms", NULL);
    void *xplatui = assembly ? class_from_name(get_image(assembly), "System.Windows.Forms", "XplatUI") : NULL;
    void *method = xplatui ? get_method(xplatui, "PostMessage", 4) : NULL;
    if (!method)
        return;
    void *args[] = {&hwnd, &msg, &wparam, &lparam};
    void *exception = NULL;
    runtime_invoke(method, NULL, args, &exception);
}

/* Finds the words of the text: runs of non-blank characters, with what stands between < and >
 * taken as markup in XML text. Positions count characters as a .NET string does (UTF-16 units of
 * the UTF-8 text). Returns the number of words; starts and ends are malloc'd. */
static int find_words(const char *text, int text_type, int **starts, int **ends)
{
    int count = 0, pos = 0, in_word = 0, in_markup = 0;
    size_t cap = strlen(text) / 2 + 1;
    *starts = malloc(cap * sizeof(int));
    *ends = malloc(cap * sizeof(int));
    for (const unsigned char *p = (const unsigned char *)text;; p++) {
        int separator = *p == '\0' || *p == ' ' || (*p >= '\t' && *p <= '\r') || in_markup;
        if (text_type == DFTTS_TEXT_TYPE_XML && *p == '<')
            separator = in_markup = 1;
        else if (in_markup && *p == '>')
            in_markup = 0;
        if (separator && in_word) {
            (*ends)[count++] = pos;
            in_word = 0;
        } else if (!separator && !in_word) {
            (*starts)[count] = pos;
            in_word = 1;
        }
        if (*p == '\0')
            return count;
        if ((*p & 0xC0) != 0x80)
            pos += *p >= 0xF0 ? 2 : 1;
    }
}

static int find_voice(int vet, const char *name, int id, int lang)
{
    for (int i = 0; i < NUM_VOICES; i++)
        if (loaded[i] && vet == NEOSPEECHVOICETEXT && id == slots[i].id && lang == slots[i].lang && name && strcmp(name, slots[i].name) == 0)
            return i;
    return -1;
}

static void *speak_words(void *unused)
{
    (void)unused;
    int in_mono = attach_thread();
    for (int i = 0;; i++) {
        pthread_mutex_lock(&lock);
        while (paused && !stopping)
            pthread_cond_wait(&changed, &lock);
        int stop = stopping;
        pthread_mutex_unlock(&lock);
        if (stop || i == speech.count)
            break;
        post_message(speech.hwnd, WIN_SPEAK_MSG, speech.starts[i], speech.ends[i]);
        struct timespec until;
        clock_gettime(CLOCK_REALTIME, &until);
        until.tv_nsec += WORD_MS * 1000000L;
        until.tv_sec += until.tv_nsec / 1000000000L;
        until.tv_nsec %= 1000000000L;
        pthread_mutex_lock(&lock);
        while (!stopping && pthread_cond_timedwait(&changed, &lock, &until) == 0)
            ;
        pthread_mutex_unlock(&lock);
    }
    pthread_mutex_lock(&lock);
    speaking = 0;
    pthread_mutex_unlock(&lock);
    if (in_mono) {
        void *(*thread_current)(void) = mono("mono_thread_current");
        void (*thread_detach)(void *) = mono("mono_thread_detach");
        thread_detach(thread_current());
    }
    return NULL;
}

/* Ends the speech of that engine type and language (any speech when all is set) and waits for
 * its thread, so that no message comes after. */
static void stop_speech(int all, int vet, int lang)
{
    pthread_mutex_lock(&lock);
    int ours = have_thread && (all || (speech.vet == vet && speech.lang == lang));
    if (ours) {
        stopping = 1;
        pthread_cond_broadcast(&changed);
    }
    pthread_mutex_unlock(&lock);
    if (!ours)
        return;
    pthread_join(speech_thread, NULL);
    free(speech.starts);
    free(speech.ends);
    have_thread = speaking = paused = stopping = 0;
}

void InitDFTTSEngineEx3(void *hwnd,
    const char *db0, const char *db1, const char *db2, const char *db3, const char *db4, const char *db5,
    const char *db6, const char *db7, const char *db8, const char *db9, const char *db10, const char *db11,
    const char *lic0, const char *lic1, const char *lic2, const char *lic3, const char *lic4, const char *lic5,
    const char *lic6, const char *lic7, const char *lic8, const char *lic9, const char *lic10, const char *lic11,
    int *engines, int *results)
{
    const char *folders[NUM_VOICES] = {db0, db1, db2, db3, db4, db5, db6, db7, db8, db9, db10, db11};
    const char *drive_c = getenv("DFTTS_DRIVE_C");
    owner_window = hwnd;
    for (int i = 0; i < NUM_VOICES; i++) {
        const char *folder = folders[i] ? folders[i] : "";
        int on_c = (folder[0] == 'C' || folder[0] == 'c') && folder[1] == ':';
        char path[4096];
        struct stat st;
        snprintf(path, sizeof path, "%s%s", on_c ? (drive_c ? drive_c : "") : "", folder + (on_c ? 2 : 0));
        for (char *p = path; *p; p++)
            if (*p == '\\')
                *p = '/';
        loaded[i] = (!on_c || drive_c) && stat(path, &st) == 0 && S_ISDIR(st.st_mode);
        engines[i] = NEOSPEECHVOICETEXT;
        results[i] = loaded[i] ? INIT_DFTTS_ENGINE_SUCCESS : INIT_DFTTS_ENGINE_ERROR_DB_SPEECH_DB_FAIL;
    }
}

int GetDFTTSVoice(int index, int *vet, unsigned char *name, int *name_len, int *voice_id, int *lang)
{
    for (int i = 0; i < NUM_VOICES; i++) {
        if (!loaded[i] || index-- > 0)
            continue;
        *vet = NEOSPEECHVOICETEXT;
        *name_len = (int)strlen(slots[i].name);
        memcpy(name, slots[i].name, *name_len);
        *voice_id = slots[i].id;
        *lang = slots[i].lang;
        return GET_DFTTS_VI_SUCCESS;
    }
    return GET_DFTTS_VI_NO_MORE_ITEMS;
}

int DFTTSSpeak(void *hwnd, int vet, const char *voice_name, int voice_id, int lang, const char *text,
    int pitch, int speed, int volume, int pause, int dict_id, int text_type, int output_format)
{
    if (!text || !*text)
        return DFTTS_SPEAK_ERROR_TEXT_ZERO_LEN;
    if (find_voice(vet, voice_name, voice_id, lang) < 0)
        return DFTTS_SPEAK_ERROR_INVALID_VOICE;
    pthread_mutex_lock(&lock);
    int busy = speaking;
    pthread_mutex_unlock(&lock);
    if (busy)
        return DFTTS_SPEAK_ERROR_ALREADYPLAYING;
    stop_speech(1, 0, 0); /* joins a speech that has ended on its own */
    speech.hwnd = hwnd;
    speech.vet = vet;
    speech.lang = lang;
    speech.count = find_words(text, text_type, &speech.starts, &speech.ends);
    have_thread = speaking = 1;
    pthread_create(&speech_thread, NULL, speak_words, NULL);
    return DFTTS_SPEAK_SUCCESS;
}

int DFTTSPause(int vet, int lang)
{
    pthread_mutex_lock(&lock);
    int found = speaking && speech.vet == vet && speech.lang == lang;
    if (found)
        paused = 1;
    pthread_mutex_unlock(&lock);
    return found ? DFTTS_PAUSE_SUCCESS : DFTTS_PAUSE_ERROR_OBJECT_NOT_FOUND;
}

int DFTTSResume(int vet, int lang)
{
    pthread_mutex_lock(&lock);
    int found = speaking && paused && speech.vet == vet && speech.lang == lang;
    if (found) {
        paused = 0;
        pthread_cond_broadcast(&changed);
    }
    pthread_mutex_unlock(&lock);
    return found ? DFTTS_RESUME_SUCCESS : DFTTS_RESUME_ERROR_NOTHING_TO_RESUME;
}

int DFTTSStop(int vet, int lang)
{
    stop_speech(0, vet, lang);
    return DFTTS_STOP_SUCCESS;
}

int DFTTSExportToFileEx(int vet, const char *voice_name, int voice_id, int lang, const char *text,
    int pitch, int speed, int volume, int pause, int dict_id, int text_type, const char *file_path,
    int file_format, const char *encoding, int rate, int channels)
{
    if (!text || !*text)
        return DFTTS_EXPORT_ERROR_TEXT_ZERO_LEN;
    if (find_voice(vet, voice_name, voice_id, lang) < 0)
        return DFTTS_EXPORT_ERROR_INVALID_VOICE;
    if (!encoding || strcmp(encoding, "pcm16") != 0)
        return DFTTS_EXPORT_ERROR_FORMAT_NOT_SUPPORTED;
    FILE *file = file_path ? fopen(file_path, "wb") : NULL;
    if (!file)
        return DFTTS_EXPORT_ERROR_GEN_FILE_FAIL;
    int *starts, *ends;
    int words = find_words(text, text_type, &starts, &ends);
    free(starts);
    free(ends);
    /* Each word is a tone of WORD_MS, with a third of that in silence between words. */
    uint32_t tone = (uint32_t)rate * WORD_MS / 1000, gap = tone / 3;
    uint32_t frames = words > 0 ? words * tone + (words - 1) * gap : 0;
    uint32_t data_size = frames * channels * 2;
    uint16_t pcm = 1, ch = (uint16_t)channels, align = (uint16_t)(channels * 2), bits = 16;
    uint32_t riff_size = 36 + data_size, fmt_size = 16, sample_rate = rate, byte_rate = rate * align;
    fwrite("RIFF", 1, 4, file);
    fwrite(&riff_size, 4, 1, file);
    fwrite("WAVEfmt ", 1, 8, file);
    fwrite(&fmt_size, 4, 1, file);
    fwrite(&pcm, 2, 1, file);
    fwrite(&ch, 2, 1, file);
    fwrite(&sample_rate, 4, 1, file);
    fwrite(&byte_rate, 4, 1, file);
    fwrite(&align, 2, 1, file);
    fwrite(&bits, 2, 1, file);
    fwrite("data", 1, 4, file);
    fwrite(&data_size, 4, 1, file);
    for (uint32_t f = 0; f < frames; f++) {
        uint32_t at = f % (tone + gap);
        int16_t sample = at < tone ? (int16_t)(8000 * sin(2 * M_PI * 440 * at / rate)) : 0;
        for (int c = 0; c < channels; c++)
            fwrite(&sample, 2, 1, file);
    }
    if (fclose(file) != 0)
        return DFTTS_EXPORT_ERROR_GEN_FILE_FAIL;
    post_message(owner_window, WIN_EXPORT_MSG, 0, 0);
    return DFTTS_EXPORT_SUCCESS;
}

int UninitDFTTSEngine(void)
{
    stop_speech(1, 0, 0);
    memset(loaded, 0, sizeof loaded);
    return UNINIT_DFTTS_ENGINE_SUCCESS;
}
